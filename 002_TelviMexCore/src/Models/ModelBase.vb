' Base for bindable models that raise PropertyChanged and also record the names of properties that
' were changed.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Namespace Models
    Public MustInherit Class ModelBase
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Changes As New HashSet(Of String)

        Protected Sub RaisePropertyChanged(<CallerMemberName()> Optional PropertyName As String = "")
            ' The HashSet keeps each name once however often it changes; CallerMemberName supplies
            ' the calling property's name when none is passed.
            Changes.Add(PropertyName)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
        End Sub
    End Class
End Namespace
