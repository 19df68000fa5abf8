Imports Newtonsoft.Json.Linq
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' Class oject definiton for an interactive control of various objects
''' in an SiMon Dashboard (XAML)
''' </summary>
Public Class XAMLSchemaItem
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Name of schema
    ''' 
    ''' Naming schema should be started with prefix 'sdb' or 'dk' 
    ''' (e.g. 'sdbRect-01')
    ''' </summary>
    Public Property SchemaName As String
        Set(value As String)
            _SchemaName = value
            RaisePropertyChanged()
        End Set
        Get
            Return _SchemaName
        End Get
    End Property
    Private _SchemaName As String

    ''' <summary>
    ''' Description of object which will be shown to the user in the UI
    ''' If no description is set, the name of the shape will be used
    ''' </summary>
    Public Property Description As String
        Set(value As String)
            _Description = value
            RaisePropertyChanged()
        End Set
        Get
            ' A blank or whitespace description falls back to SchemaName, so this returns Nothing
            ' when both are unset. Changing SchemaName raises no event for Description, so a UI
            ' bound to Description will not refresh.
            If String.IsNullOrWhiteSpace(_Description) Then
                Return SchemaName
            Else
                Return _Description
            End If
        End Get
    End Property
    Private _Description As String

    ''' <summary>
    ''' Containts a list of properties which should be replaced when this shape is added to dashboard
    ''' </summary>
    Public Property ReplaceTags As String
        Set(value As String)
            _ReplaceTags = value
            RaisePropertyChanged()
        End Set
        Get
            Return _ReplaceTags
        End Get
    End Property
    Private _ReplaceTags As String

    ''' <summary>
    ''' --------------------
    ''' EVENTS
    ''' --------------------
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged-Event of XAMLSchemaItem
    ''' </summary>
    ''' <param name="propertyName"></param>
    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        ' The event name comes from CallerMemberName, so it always matches the property whose
        ' setter made the call.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
