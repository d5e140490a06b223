''' <summary>
''' Holds a public SchnellBeenden flag, initially False, and private accessors for Core.db.Ticket
''' and Core.db.Fremd.
''' </summary>
Friend Module mDatenbankPublic
  Public SchnellBeenden As Boolean = False

  Private Function GetDB() As Core.datenbank
    Return Core.db.Ticket
  End Function
  Private Function GetDB_Fremd() As Core.datenbank
    Return Core.db.Fremd
  End Function
End Module
