Imports TelviMex.Core.Models
Imports TelviMex.Core.Models.Tickets
Imports System.Data.SqlClient

''' <summary>
''' Holds one SchnellBeenden flag, which is False until set.
''' </summary>
Public Class mPublic
    Public SchnellBeenden As Boolean = False


End Class
