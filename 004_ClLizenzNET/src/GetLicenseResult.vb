''' <summary>
''' Holds one record of license details as returned in the list from LicenseManager.GetLicense.
''' Properties declared without a type, such as PROBLEMSTART, ADRESSID and KUNDE, are Object, so
''' callers must cast them. The five FeatureMAP integers are bit maps suited to LicenseManager's bit
''' helpers.
''' </summary>
Public Class GetLicenseResult
    Public Property LizenzID As String
    Public Property Programm As Integer
    Public Property Version As Integer
    Public Property LIZENZEN As Integer
    Public Property ABLAUF As Date
    Public Property GESPERRT As Integer
    Public Property Offlineblocked As Integer
    Public Property PROBLEMSTART
    Public Property ADRESSID
    Public Property FeatureMAP1 As Integer
    Public Property FeatureMAP2 As Integer
    Public Property FeatureMAP3 As Integer
    Public Property FeatureMAP4 As Integer
    Public Property FeatureMAP5 As Integer
    Public Property KUNDE
    Public Property ANWENDER
    Public Property RECHNUNG
    Public Property URRECHNUNG
    Public Property Hinweis As String
    Public Property Bemerkung As String
    Public Property SYRINEX_CHANGE_LOG As String
End Class
