' Holds one value of any type with its date; IgnoreDataMember keeps istOnline out of data-contract
' serialization.
Imports System.Runtime.Serialization
Public Class clsWertMig
    Private m_Wert As Object
    Public Property Wert() As Object
        Get
            Return m_Wert
        End Get
        Set(value As Object)
            m_Wert = value
        End Set
    End Property
    Public Property Datum As Date
    <IgnoreDataMember>
    Public Property istOnline As Long
End Class
