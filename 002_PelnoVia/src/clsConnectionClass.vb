''' <summary>
''' Carries the SQL Server connection values: server, database, user name and password, as four
''' plain string properties. They have no validation and raise no change notifications. Each value
''' stays Nothing until a caller sets it, and callers read the values back directly to build their
''' connections.
''' </summary>
Public Class clsConnectionClass

    Private m_SQLSERVER As String
    Private m_SQLDB As String
    Private m_SQLUSER As String
    Private m_SQLPASS As String
        Public Property SQLSERVER() As String
            Get
                Return m_SQLSERVER
            End Get
            Set(ByVal value As String)
                m_SQLSERVER = value
            End Set
        End Property
        Public Property SQLDB() As String
            Get
                Return m_SQLDB
            End Get
            Set(ByVal value As String)
                m_SQLDB = value
            End Set
        End Property
        Public Property SQLUSER() As String
            Get
                Return m_SQLUSER
            End Get
            Set(ByVal value As String)
                m_SQLUSER = value
            End Set
        End Property
        Public Property SQLPASS() As String
            Get
                Return m_SQLPASS
            End Get
            Set(ByVal value As String)
                m_SQLPASS = value
            End Set
        End Property
End Class
