Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace Global.PriraTo.Controls.MvvmFoundation

    ''' <summary>
    ''' Base for objects that notify their property changes. It carries a data contract, so its
    ''' subclasses can be saved; it has no data members of its own.
    ''' </summary>
    <DataContract()> Public MustInherit Class ObservableObject
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(PropertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
        End Sub

    End Class

End Namespace
