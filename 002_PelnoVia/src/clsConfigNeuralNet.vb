' Holds the settings and stored state of one neural network: inputs, layer sizes, training
' parameters, serialised weights, standardisation data and the training schedule. Only IsActive
' raises PropertyChanged; every other property is an auto-property that notifies no one.
Imports System.ComponentModel

Public Class clsConfigNeuralNet
    Implements INotifyPropertyChanged


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _isActive As Long

    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        ' When the name is Nothing, as IsActive passes it, listeners are told that all properties
        ' may have changed rather than one named property.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Property ID As Integer
    Public Property sname As String
    Public Property bez As String
    Public Property InputDK As String
    Public Property InputNeurons As String
    Public Property NeuronTypes As String
    Public Property HiddenNeuronsCount As Integer
    Public Property LearningRate As Double
    Public Property Momentum As Double
    Public Property Epochs As Integer
    Public Property WeightsAndBiases As String
    Public Property StandardMeans As String
    Public Property StandardDev As String
    Public Property StandardDistinctValues As String
    Public Property Standardize As Boolean
    Public Property IsActive As Long
        Get
            Return _isActive
        End Get
        Set(value As Long)
            ' Raises the event on every assignment, even when the new value equals the old one.
            _isActive = value
            NotifyPropertyChanged()
        End Set
    End Property
    Public Property TrainRowPercent As Double
    Public Property TrainInterval As PortingFromFramework.DateInterval
    Public Property TrainIntervalAmount As Integer
    Public Property TrainLastDate As Date

End Class
