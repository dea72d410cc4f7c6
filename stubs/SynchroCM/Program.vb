' SynchroCM stand-in: the suite's companion program; it only stays running until it is killed.
Module Program
  Sub Main()
    Threading.Thread.Sleep(Threading.Timeout.Infinite)
  End Sub
End Module
