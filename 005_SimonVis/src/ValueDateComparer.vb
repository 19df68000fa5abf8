' Orders clsValueDate items ascending by Datum, using Datum's own CompareTo.
Imports PelnoVia

Public Class ValueDateComparer
    Implements IComparer(Of clsValueDate)

    Public Function Compare(x As clsValueDate, y As clsValueDate) As Integer Implements IComparer(Of clsValueDate).Compare
        Return x.Datum.CompareTo(y.Datum)
    End Function
End Class
