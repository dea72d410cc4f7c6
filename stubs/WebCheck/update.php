Web check stand-in: SyncDM's check request (update.php?clientDB=...&dm=1) gets this page with 200 OK.
