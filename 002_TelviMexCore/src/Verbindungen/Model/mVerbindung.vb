' Holds the details of one remote connection (Verbindungsart, IDIP, passwords, RDP display
' options, note) and the list entry that stores them. mVerbindung properties raise PropertyChanged
' only when the stored value changes. mVerbindungenListe keeps those details as XML that is
' AES-encrypted into its Inhalt string. Reading Details decrypts and deserializes Inhalt into a
' fresh mVerbindung and subscribes to it. Any later change on that object is serialized and
' encrypted back into Inhalt, so Inhalt is the single stored form.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Serialization

Namespace Verbindungen.Model
Public Class mVerbindung
    Inherits Models.ModelBase
    Public Enum eVerbindungsart
        Remotedesktop = 0
        TeamViewer = 1
    End Enum

    Private _verbindungsart As eVerbindungsart
    Public Property Verbindungsart As eVerbindungsart
        Get
            Return _verbindungsart
        End Get
        Set
            If _verbindungsart = Value Then Return
            _verbindungsart = Value
            RaisePropertyChanged("Verbindungsart")
        End Set
    End Property

    Private _iDIP As String
    Public Property IDIP As String
        Get
            Return _iDIP
        End Get
        Set
            ' Is compares string references, so equal text held in a different string instance
            ' still counts as a change and raises the event.
            If _iDIP Is Value Then Return
            _iDIP = Value
            RaisePropertyChanged("IDIP")
        End Set
    End Property

    Private _kennwort As String
    Public Property Kennwort As String
        Get
            Return _kennwort
        End Get
        Set
            If _kennwort Is Value Then Return
            _kennwort = Value
            RaisePropertyChanged("Kennwort")
        End Set
    End Property

    Private _rDPBenutzer As String
    Public Property RDPBenutzer As String
        Get
            Return _rDPBenutzer
        End Get
        Set
            If _rDPBenutzer Is Value Then Return
            _rDPBenutzer = Value
            RaisePropertyChanged("RDPBenutzer")
        End Set
    End Property

    Private _rDPKennwort As String
    Public Property RDPKennwort As String
        Get
            Return _rDPKennwort
        End Get
        Set
            If _rDPKennwort Is Value Then Return
            _rDPKennwort = Value
            RaisePropertyChanged("RDPKennwort")
        End Set
    End Property

    Private _rDPFullscreen As Boolean
    Public Property RDPFullscreen As Boolean
        Get
            Return _rDPFullscreen
        End Get
        Set
            If _rDPFullscreen = Value Then Return
            _rDPFullscreen = Value
            RaisePropertyChanged("RDPFullscreen")
        End Set
    End Property
    Private _alleDesktops As Boolean
    Public Property AlleDesktops As Boolean
        Get
            Return _alleDesktops
        End Get
        Set
            If _alleDesktops = Value Then Return
            _alleDesktops = Value
            RaisePropertyChanged("AlleDesktops")
        End Set
    End Property

    Private _notiz As String
    Public Property Notiz As String
        Get
            Return _notiz
        End Get
        Set
            If _notiz Is Value Then Return
            _notiz = Value
            RaisePropertyChanged("Notiz")
        End Set
    End Property

End Class

''' <summary>
''' One row of the connection tree. ID, Parent, AdresseID, Art, Bezeichnung and Sort mirror the
''' VerbindungenNeu columns, and Inhalt carries the encrypted mVerbindung.
''' </summary>
Public Class mVerbindungenListe
    Inherits Models.ModelBase

    Dim AES As New AES_versschlüsseln

    Private _iD As Integer
    Public Property ID As Integer
        Get
            Return _iD
        End Get
        Set(ByVal value As Integer)
            If _iD = value Then Return
            _iD = value
            RaisePropertyChanged("ID")
        End Set
    End Property

    Private _parent As Integer?
    Public Property Parent As Integer?
        Get
            Return _parent
        End Get
        Set(value As Integer?)
            ' If either side is Nothing, the comparison yields Nothing, which If treats as False.
            ' So every assignment involving Nothing stores the value and raises PropertyChanged.
            If _parent = value Then Return
            _parent = value
            RaisePropertyChanged("Parent")
        End Set
    End Property

    Private _adresseID As Integer
    Public Property AdresseID As Integer
        Get
            Return _adresseID
        End Get
        Set(value As Integer)
            If _adresseID.Equals(value) Then Return
            _adresseID = value
            RaisePropertyChanged("AdresseID")
        End Set
    End Property

    Private _art As Integer
    Public Property Art As Integer
        Get
            Return _art
        End Get
        Set(value As Integer)
            If _art.Equals(value) Then Return
            _art = value
            RaisePropertyChanged("Art")
        End Set
    End Property

    Private _bezeichnung As String
    Public Property Bezeichnung As String
        Get
            Return _bezeichnung
        End Get
        Set(value As String)
            If _bezeichnung Is value Then Return
            _bezeichnung = value
            RaisePropertyChanged("Bezeichnung")
        End Set
    End Property

    Private _sort As Integer?
    Public Property Sort As Integer?
        Get
            Return _sort
        End Get
        Set(value As Integer?)
            If _sort = value Then Return
            _sort = value
            RaisePropertyChanged("Sort")
        End Set
    End Property

    Private _inhalt As String
    Public Property Inhalt As String
        Get
            Return _inhalt
        End Get
        Set(value As String)
            ' Unlike the Is checks elsewhere, = compares text, so only different string content
            ' counts as a change.
            If _inhalt = value Then Return
            _inhalt = value
            RaisePropertyChanged("Inhalt")
        End Set
    End Property

    ''' <summary>
    ''' WithEvents lets VerbindungPropChanged follow whichever instance is currently held in
    ''' _verbindung.
    ''' </summary>
    Private WithEvents _verbindung As mVerbindung
    Public Property Details As mVerbindung
        Get
            ' Each read builds a new object, decrypted from Inhalt when it has text and otherwise
            ' an empty mVerbindung. Assigning it to _verbindung moves the event subscription to
            ' it. Only the object from the latest read writes back into Inhalt; earlier copies no
            ' longer do.
            If Inhalt <> "" Then
                Dim decr = AES.Entschlüsseln(Inhalt, "<AES_KEY_PLACEHOLDER>")
                _verbindung = Deserialize(decr)
            Else
                _verbindung = New mVerbindung
            End If
            Return _verbindung
        End Get
        Set(value As mVerbindung)
            ' The setter stores the encrypted form of value but does not keep value itself, so
            ' later edits to that object are not written back. Read Details again to get a tracked
            ' copy.
            Dim encr = Serialize(value)
            encr = AES.Verschlüsseln(encr, "<AES_KEY_PLACEHOLDER>")
            Inhalt = encr
        End Set
    End Property

    ''' <summary>
    ''' Each property change on the tracked details re-serializes the whole object and replaces
    ''' Inhalt. That in turn raises PropertyChanged for Inhalt when the text differs.
    ''' </summary>
    Private Sub VerbindungPropChanged(sender As Object, e As PropertyChangedEventArgs) Handles _verbindung.PropertyChanged

        Dim encr = Serialize(_verbindung)
        encr = AES.Verschlüsseln(encr, "<AES_KEY_PLACEHOLDER>")
        Inhalt = encr

    End Sub

    Private Function Serialize(Verbindung As mVerbindung) As String
        Dim stream = New MemoryStream()
        Dim xmlSerializer = New XmlSerializer(Verbindung.GetType())
        xmlSerializer.Serialize(stream, Verbindung)
        ' GetBuffer returns the stream's whole internal buffer, so the string can end with NUL
        ' characters from unused capacity. Deserialize strips them.
        Dim r = System.Text.Encoding.UTF8.GetString(stream.GetBuffer())
        stream.Close()
        Return r
    End Function

    Private Function Deserialize(xml As String) As mVerbindung
        Dim c As New mVerbindung
        Dim xmlSerializer = New XmlSerializer(c.GetType())

        ' Removes control characters other than tab, line feed and carriage return before the XML
        ' parser sees them, including trailing NULs left by Serialize.
        Dim xmlStr As String = Regex.Replace(xml, "[\x00-\x08\x0B\x0C\x0E-\x1F]", "")
        Dim stream = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(xmlStr))
        Dim r = CType(xmlSerializer.Deserialize(stream), mVerbindung)
        stream.Close()
        Return r
    End Function

End Class
End Namespace
