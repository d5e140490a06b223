Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.ComponentModel

''' <summary>
''' Settings for the ticket report, stored as XML in Einstellungen\Ticketbericht.xml under the
''' application base directory. Each property setter returns early when the value doesn't change, so
''' RaisePropertyChanged fires only on real changes. The property name passed to it must match the
''' property's own name.
''' </summary>
Public Class clEinstellungenTicketbericht
    Inherits Models.ModelBase

    Private Shared ReadOnly Einstellungen As String = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "Einstellungen", "Ticketbericht.xml")

    ''' <summary>
    ''' Returns a fresh default instance when the file is missing or can't be read: Zeitraum is
    ''' Heute, the numbers are 0, the flags are False, the dates are Date.MinValue and Betreff is
    ''' Nothing. A read failure is logged first. XmlSerializer restores only the public read/write
    ''' properties.
    ''' </summary>
    Public Shared Function Load() As clEinstellungenTicketbericht
        If File.Exists(Einstellungen) Then
            Try
                Dim Deserializer As New XmlSerializer(GetType(clEinstellungenTicketbericht))
                Dim Dateistream As New FileStream(Einstellungen, FileMode.Open)
                Dim XMLReader As XmlReader
                XMLReader = XmlReader.Create(Dateistream)

                Dim Geladen As clEinstellungenTicketbericht = Deserializer.Deserialize(XMLReader)
                ' The stream is closed only once deserialization has succeeded.
                Dateistream.Close()
                Return Geladen
            Catch ex As Exception
                ' A new instance is passed as the origin so that the log shows this class's name.
                SYRINEXLog.Write(ex.Message, New clEinstellungenTicketbericht)
            End Try
        End If

        Return New clEinstellungenTicketbericht
    End Function
    ''' <summary>
    ''' Overwrites the whole file with the current property values. StreamWriter does not create the
    ''' Einstellungen folder, and any exception here reaches the caller.
    ''' </summary>
    Public Sub Save()

        Dim Serializer As New XmlSerializer(GetType(clEinstellungenTicketbericht))
        Dim writer As TextWriter = New StreamWriter(Einstellungen)
        Serializer.Serialize(writer, Me)
        writer.Close()

    End Sub
    ''' <summary>
    ''' XmlSerializer writes enum members by name. Renaming a member stops files saved earlier from
    ''' loading, and Load then falls back to the defaults.
    ''' </summary>
    Public Enum Zeitraeume
        Heute = 0
        Woche
        Monat
        frei
    End Enum

    Private _Zeitraum As Zeitraeume
    Public Property Zeitraum As Zeitraeume
        Get
            Return _Zeitraum
        End Get
        Set(value As Zeitraeume)
            If _Zeitraum = value Then Return
            _Zeitraum = value
            RaisePropertyChanged("Zeitraum")
        End Set
    End Property

    Private _PostfachID As Integer
    Public Property PostfachID As Integer
        Get
            Return _PostfachID
        End Get
        Set(value As Integer)
            ' Integer.Equals compares the values, which works the same as the = checks in the
            ' other setters.
            If _PostfachID.Equals(value) Then Return
            _PostfachID = value
            RaisePropertyChanged("PostfachID")
        End Set
    End Property

    Private _EinstellbarProTicket As Boolean
    Public Property EinstellbarProTicket As Boolean
        Get
            Return _EinstellbarProTicket
        End Get
        Set(value As Boolean)
            If _EinstellbarProTicket = value Then Return
            _EinstellbarProTicket = value
            RaisePropertyChanged("EinstellbarProTicket")
        End Set
    End Property

    Private _EinstellbarProArt As Boolean
    Public Property EinstellbarProArt As Boolean
        Get
            Return _EinstellbarProArt
        End Get
        Set(value As Boolean)
            If _EinstellbarProArt = value Then Return
            _EinstellbarProArt = value
            RaisePropertyChanged("EinstellbarProArt")
        End Set
    End Property

    Private _FreiStart As Date
    Public Property FreiStart As Date
        Get
            Return _FreiStart
        End Get
        Set(value As Date)
            ' Date equality compares the exact ticks, so a value that differs only in its time of
            ' day still counts as a change.
            If _FreiStart = value Then Return
            _FreiStart = value
            RaisePropertyChanged("FreiStart")
        End Set
    End Property

    Private _FreiEnde As Date
    Public Property FreiEnde As Date
        Get
            Return _FreiEnde
        End Get
        Set(value As Date)
            If _FreiEnde = value Then Return
            _FreiEnde = value
            RaisePropertyChanged("FreiEnde")
        End Set
    End Property

    Private _EmailVorlage As Integer
    Public Property EmailVorlage As Integer
        Get
            Return _EmailVorlage
        End Get
        Set(value As Integer)
            If _EmailVorlage.Equals(value) Then Return
            _EmailVorlage = value
            RaisePropertyChanged("EmailVorlage")
        End Set
    End Property

    Private _Betreff As String
    Public Property Betreff As String
        Get
            Return _Betreff
        End Get
        Set(value As String)
            ' In Visual Basic the = operator treats Nothing and "" as equal. Setting "" while
            ' _Betreff is Nothing therefore keeps Nothing and raises no notification.
            If _Betreff = value Then Return
            _Betreff = value
            RaisePropertyChanged("Betreff")
        End Set
    End Property

End Class
