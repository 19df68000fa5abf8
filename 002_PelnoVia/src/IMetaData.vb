' Provides the shared base for metadata items. Each derived class reports its own validity as a
' OneOf of ValidMetaData or InvalidMetaData. Every instance carries a highlight flag that raises
' PropertyChanged when set. InvalidMetaData carries the message and the failing item, so a caller
' can point back at the item that broke.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports Newtonsoft.Json
Imports OneOf

Public MustInherit Class clsMetaDataBase
    Implements INotifyPropertyChanged

    Private _IsHighlighted As Boolean

    <JsonIgnore>
    Public Property IsHighlighted As Boolean
        Get
            Return Me._IsHighlighted
        End Get
        Set(value As Boolean)
            Me._IsHighlighted = value
            ' The event is raised on every set, even when the value is unchanged.
            Me.RaisePropertyChanged(NameOf(Me.IsHighlighted))
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public MustOverride Function IsValidMetaData() As OneOf(Of ValidMetaData, InvalidMetaData)

    Protected Sub RaisePropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class

Public Structure ValidMetaData
    Public Shared [Default] As ValidMetaData

End Structure

Public Structure InvalidMetaData
    Public ReadOnly InvalidMessage As String

    Public ReadOnly HasMessage As Boolean

    Public ReadOnly InvalidItem As clsMetaDataBase

    Public Sub New(message As String, invalidItem As clsMetaDataBase)
        Me.InvalidMessage = message
        ' A message made only of spaces counts as no message.
        Me.HasMessage = Not String.IsNullOrWhiteSpace(message)
        Me.InvalidItem = invalidItem
    End Sub

End Structure
