' Holds a ticket's print options as change-notifying properties: three content switches, a
' print-form path and a switch for all work steps. Each setter compares the new value with its
' backing field and leaves early when nothing changed. RaisePropertyChanged from ModelBase
' therefore fires only on a real change. The name passed to it must match the property name
' exactly, or bound listeners will not react.
Imports TelviMex.Core.Models

Public Class clTemplateTicketDruck
    Inherits ModelBase

    Private _Zeiten As Boolean
    Property Zeiten As Boolean
        Get
            Return _Zeiten
        End Get
        Set(value As Boolean)
            If _Zeiten = value Then Exit Property
            _Zeiten = value
            RaisePropertyChanged("Zeiten")
        End Set
    End Property
    Private _Texte As Boolean
    Property Texte As Boolean
        Get
            Return _Texte
        End Get
        Set(value As Boolean)
            If _Texte = value Then Exit Property
            _Texte = value
            RaisePropertyChanged("Texte")
        End Set
    End Property
    Private _Taetigkeiten As Boolean
    Property Taetigkeiten As Boolean
        Get
            Return _Taetigkeiten
        End Get
        Set(value As Boolean)
            If _Taetigkeiten = value Then Exit Property
            _Taetigkeiten = value
            RaisePropertyChanged("Taetigkeiten")
        End Set
    End Property
    Private _druckformularPfad As String
    Property DruckformularPfad As String
        Get
            Return _druckformularPfad
        End Get
        Set(value As String)
            ' With VB's = on strings, Nothing and an empty string compare equal, so switching
            ' between them raises no notification.
            If _druckformularPfad = value Then Exit Property
            _druckformularPfad = value
            RaisePropertyChanged("DruckformularPfad")
        End Set
    End Property
    Private _alleArbeitschritte As Boolean
    Property AlleArbeitsschritte As Boolean
        Get
            Return _alleArbeitschritte
        End Get
        Set(value As Boolean)
            If _alleArbeitschritte = value Then Exit Property
            _alleArbeitschritte = value
            ' The notification uses the property name, not the differently spelled backing field.
            RaisePropertyChanged("AlleArbeitsschritte")
        End Set
    End Property


End Class
