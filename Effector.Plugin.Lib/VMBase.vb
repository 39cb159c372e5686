Imports System.ComponentModel

Namespace Global.Effector.Plugin.Lib

    Public Class VMBase
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub NotifyPropertyChanged(sPropertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(sPropertyName))
        End Sub
    End Class

End Namespace
