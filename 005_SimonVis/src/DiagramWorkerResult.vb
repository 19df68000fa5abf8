' Result of a diagram worker: data points in a concurrent queue and min/max dates stored as
' doubles.
Option Strict On

Imports System.Collections.Concurrent
Imports OxyPlot

Public Class DiagramWorkerResult
  Public Property ValueQueue As ConcurrentQueue(Of DataPoint)
  Public Property MinDate As Double
  Public Property MaxDate As Double
End Class
