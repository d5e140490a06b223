Imports System.IO.Compression
Imports MySqlConnector
Imports TelviMex.Basic.DTO.Settings
Imports TelviMex.Basic.ViewControls.Configuration.Entities.PostfachStandard
Imports System.Security.Cryptography
Imports System.Data.SqlClient

''' <summary>
''' Declares no members; it only carries the imports above it.
''' </summary>
Public Class Class1


End Class
