''' <summary>
''' The typed data set of the client checks: Clients holds the web's clients and ClientsLoc the
''' local ones, each as ID, ModifDate and IsVisible. IsVisible is an Integer column, so a bit that
''' SqlClient reads as True is stored as 1, as MySQL's tinyint is.
''' </summary>
Public Class DataSetDM
  Inherits DataSet

  Public ReadOnly Clients As New ClientsDataTable("Clients")
  Public ReadOnly ClientsLoc As New ClientsDataTable("ClientsLoc")

  Public Sub New()
    Tables.Add(Clients)
    Tables.Add(ClientsLoc)
  End Sub

  Public Class ClientsDataTable
    Inherits DataTable

    Public Sub New(ByVal TableName As String)
      MyBase.New(TableName)
      Columns.Add("ID", GetType(Integer))
      Columns.Add("ModifDate", GetType(Date))
      Columns.Add("IsVisible", GetType(Integer))
      PrimaryKey = New DataColumn() {Columns("ID")}
    End Sub

    Public Function FindByID(ByVal ID As Integer) As DataRow
      Return Rows.Find(ID)
    End Function
  End Class
End Class
