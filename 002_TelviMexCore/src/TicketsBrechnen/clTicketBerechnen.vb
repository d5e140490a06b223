' Groups recorded ticket times into billing records. Three entry points load the times by period,
' by address or by ticket. VerarbeiteZeiten then sorts them into one clTemplateVorgang per
' address, and each Vorgang sorts its times into one clTemplatePosition per Art. Positions keep a
' running sum of billable minutes as times are added, and CheckVorgaenge then fills the
' per-position and per-Vorgang totals in one pass. The Vorgang objects are built fresh on every
' call, and the summing relies on that.
Imports System.Collections.Generic
Imports System.Linq
Imports TelviMex.Core.Models

Namespace TicketsBrechnen
Public Class clTicketBerechnen

    ''' <summary>
    ''' Without arguments the period runs from midnight on the 1st of the current month to this
    ''' moment plus one day. Called on the 15th at 10:00, it covers the 1st at 00:00 up to the 16th
    ''' at 10:00. Either bound can be given alone.
    ''' </summary>
    Public Function FromTimeDiff(Optional von As Date? = Nothing, Optional bis As Date? = Nothing) As clTemplateVorgang()

        If Not von.HasValue Then von = New DateTime(Date.Now.Year, Date.Now.Month, 1)
        If Not bis.HasValue Then bis = Date.Now.AddDays(1)

        Dim clTicketZeiten As New clZeitenLaden
        Dim alleZeiten = clTicketZeiten.LoadTimesZeitraum(von.Value, bis.Value, True)
        Return VerarbeiteZeiten(alleZeiten)
    End Function

    Public Function FromAdresse(Adresse As Integer) As clTemplateVorgang()
        Dim clTicketZeiten As New clZeitenLaden
        Dim alleZeiten = clTicketZeiten.LoadTimesAdresse(Adresse, True)

        Return VerarbeiteZeiten(alleZeiten)

    End Function

    Public Function FromTicket(TicketID As Integer) As clTemplateVorgang()
        Dim clTicketZeiten As New clZeitenLaden
        Dim alleZeiten = clTicketZeiten.LoadTimesTicket(TicketID, True)
        Return VerarbeiteZeiten(alleZeiten)
    End Function

    ''' <summary>
    ''' Groups by Adresse with a linear search, so Vorgänge come out in the order their address
    ''' first appears. Times for addresses A, B, A give two Vorgänge, and the first one holds two
    ''' times. An empty input yields an empty array.
    ''' </summary>
    Private Function VerarbeiteZeiten(alleZeiten() As clTemplateTicketsZeiten) As clTemplateVorgang()
        Dim vorgänge As New List(Of clTemplateVorgang)
        For Each z In alleZeiten

            Dim gefunden As Boolean = False
            For i = 0 To vorgänge.Count - 1
                If vorgänge(i).Adresse = z.Adresse Then
                    vorgänge(i).AddZeit(z)
                    gefunden = True
                    Exit For
                End If
            Next

            If Not gefunden Then
                Dim clV As New clTemplateVorgang With {
                    .Adresse = z.Adresse
                }
                clV.AddZeit(z)
                vorgänge.Add(clV)
            End If

        Next

        Return CheckVorgaenge(vorgänge.ToArray)
    End Function

    ''' <summary>
    ''' Fills the totals AddZeit leaves open: per position Anzahl, the units still to bill; per
    ''' Vorgang Offen (units still to bill), ZeitenOffen and ZeitGesamt (minutes still to bill and of
    ''' all times, each rounded to its interval).
    ''' </summary>
    Private Function CheckVorgaenge(Vorgaenge() As clTemplateVorgang) As clTemplateVorgang()
        ' Totals are added with +=, so this depends on each Vorgang being newly built by
        ' VerarbeiteZeiten; a second pass over the same array would double them. Example: a
        ' position has a billable 30-minute time of 2 Einheiten and a non-billable 15-minute time,
        ' taking those minutes as their DauerIntervall. It gets Anzahl 2, adds 30 to ZeitenOffen
        ' and adds 45 to ZeitGesamt.
        For Each vorgang In Vorgaenge
            For Each position In vorgang.Positionen
                position.Anzahl = position.Zeiten.Where(Function(z) z.Berechnen = clTemplateTicketsZeiten.ZeitZuBerechnen.ZuBerechnen).Sum(Function(z) z.Einheiten)
                vorgang.Offen += position.Anzahl
                vorgang.ZeitenOffen += position.MinutenOffen.TotalMinutes
                vorgang.ZeitGesamt += position.Zeiten.Sum(Function(z) z.DauerIntervall.TotalMinutes)
            Next
        Next
        Return Vorgaenge
    End Function

End Class

''' <summary>
''' Holds the times that clTemplateVorgang.AddZeit routes to it by Art. Besides the times, only
''' MinutenOffen is maintained here; Anzahl is filled in later by CheckVorgaenge.
''' </summary>
Public Class clTemplatePosition
    Private _art As Integer
    Public Property Art() As Integer
        Get
            Return _art
        End Get
        Set(ByVal value As Integer)
            _art = value
        End Set
    End Property
    ''' <summary>
    ''' In der Position vorhanden und lt. Einstellungen noch zu verrechnen
    ''' </summary>
    Private _minutenOffen As TimeSpan
    Public ReadOnly Property MinutenOffen() As TimeSpan
        Get
            Return _minutenOffen
        End Get

    End Property
    ''' <summary>
    ''' MinutenOffen grows only here, by the DauerIntervall of times marked ZuBerechnen; other times
    ''' are stored but not counted. This is the only way to add a time, since Zeiten hands out a
    ''' copy. The _zeiten list exists from construction through its field initializer, even though
    ''' it is declared further down.
    ''' </summary>
    Public Sub AddZeit(Zeit As clTemplateTicketsZeiten)
        _zeiten.Add(Zeit)
        If Zeit.Berechnen = clTemplateTicketsZeiten.ZeitZuBerechnen.ZuBerechnen Then
            _minutenOffen = _minutenOffen.Add(Zeit.DauerIntervall)
        End If
    End Sub

    Private _zeiten As New List(Of clTemplateTicketsZeiten)
    ''' <summary>
    ''' ToArray returns a new array on each read, so changes made to it never reach the position.
    ''' </summary>
    Public ReadOnly Property Zeiten As clTemplateTicketsZeiten()
        Get
            Return _zeiten.ToArray
        End Get

    End Property

    Private _nr As Integer
    Public Property Nr() As Integer
        Get
            Return _nr
        End Get
        Set(ByVal value As Integer)
            _nr = value
        End Set
    End Property

    Private _artikelnummer As String
    Public Property Artikelnummer() As String
        Get
            Return _artikelnummer
        End Get
        Set(ByVal value As String)
            _artikelnummer = value
        End Set
    End Property

    Private _bezeichnung As String
    Public Property Bezeichnung() As String
        Get
            Return _bezeichnung
        End Get
        Set(ByVal value As String)
            _bezeichnung = value
        End Set
    End Property

    Private _einheitMinuten As Double
    Public Property EinheitMinuten() As Double
        Get
            Return _einheitMinuten
        End Get
        Set(ByVal value As Double)
            _einheitMinuten = value
        End Set
    End Property

    Private _anzahl As Double
    Public Property Anzahl() As Double
        Get
            Return _anzahl
        End Get
        Set(ByVal value As Double)
            _anzahl = value
        End Set
    End Property

    Private _preis As Double
    Public Property Preis() As Double
        Get
            Return _preis
        End Get
        Set(ByVal value As Double)
            _preis = value
        End Set
    End Property

    Private _gPreis As Double
    Public Property GPreis() As Double
        Get
            Return _gPreis
        End Get
        Set(ByVal value As Double)
            _gPreis = value
        End Set
    End Property

    Private _postentext As String
    Public Property Postentext() As String
        Get
            Return _postentext
        End Get
        Set(ByVal value As String)
            _postentext = value
        End Set
    End Property
End Class


Public Class clTemplateVorgang

    Private _adresse As Integer
    Public Property Adresse() As Integer
        Get
            Return _adresse
        End Get
        Set(ByVal value As Integer)
            _adresse = value
        End Set
    End Property

    ''' <summary>
    ''' Adds the time to the position with the same Art. If there is none, it starts a new position
    ''' numbered Count + 1, which gives 1, 2, 3 in order of first appearance. The new position's
    ''' EinheitMinuten comes only from the IntervallArt of that first time.
    ''' </summary>
    Public Sub AddZeit(zeit As clTemplateTicketsZeiten)
        Dim gefunden As Boolean = False
        For i = 0 To _positionen.Count - 1

            If _positionen(i).Art = zeit.Art Then
                _positionen(i).AddZeit(zeit)
                gefunden = True
                Exit For
            End If

        Next

        If Not gefunden Then
            Dim clV As New clTemplatePosition With {
                .Art = zeit.Art,
                .Nr = _positionen.Count + 1,
                .EinheitMinuten = zeit.IntervallArt
            }

            clV.AddZeit(zeit)

            _positionen.Add(clV)
        End If

    End Sub

    Private _positionen As New List(Of clTemplatePosition)
    ''' <summary>
    ''' Exposes the live list, so assigning or editing it bypasses AddZeit along with the numbering
    ''' and MinutenOffen sums that AddZeit keeps.
    ''' </summary>
    Public Property Positionen() As List(Of clTemplatePosition)
        Get
            Return _positionen
        End Get
        Set(ByVal value As List(Of clTemplatePosition))
            _positionen = value
        End Set
    End Property

    Private _offen As Double
    Public Property Offen() As Double
        Get
            Return _offen
        End Get
        Set(ByVal value As Double)
            _offen = value
        End Set
    End Property

    Private _zeitenOffen As Double
    Public Property ZeitenOffen() As Double
        Get
            Return _zeitenOffen
        End Get
        Set(ByVal value As Double)
            _zeitenOffen = value
        End Set
    End Property

    Private _zeitGesamt As Double
    Public Property ZeitGesamt() As Double
        Get
            Return _zeitGesamt
        End Get
        Set(ByVal value As Double)
            _zeitGesamt = value
        End Set
    End Property

End Class
End Namespace
