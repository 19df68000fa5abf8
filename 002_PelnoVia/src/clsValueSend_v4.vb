''' <summary>
''' Extends the three-string send record with three byte-array properties, each a plain pass-through
''' to its own private field. Being Serializable, it carries those fields along with the base
''' record's when serialized.
''' </summary>
<Serializable>
Public Class clsValueSend_v4
    Inherits clsValueSend

    ''' <summary>
    ''' Runtime serialization stores fields by name, so renaming these breaks reading data written
    ''' earlier.
    ''' </summary>
    Private bm_w As Byte()
    Private bm_d As Byte()
    Private bm_r As Byte()

    Public Property bw As Byte()
        Get
            Return bm_w
        End Get
        Set(value As Byte())
            bm_w = value
        End Set
    End Property

    Public Property bd As Byte()
        Get
            Return bm_d
        End Get
        Set(value As Byte())
            bm_d = value
        End Set
    End Property

    Public Property br As Byte()
        Get
            Return bm_r
        End Get
        Set(value As Byte())
            bm_r = value
        End Set
    End Property

End Class
