Imports System.Data.SqlClient

Namespace edokadb
    ''' <summary>
    ''' Holds one shared SqlConnection; setting sConnectionString sets it on that connection.
    ''' </summary>
    Public Class clsConnectionProvider
        Private m_scoDBConnection As New SqlConnection

        Public Property sConnectionString() As String
            Get
                Return m_scoDBConnection.ConnectionString
            End Get
            Set(value As String)
                ' SqlConnection rejects a new ConnectionString while it is open, so this setter
                ' only takes effect between uses of the shared connection.
                m_scoDBConnection.ConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the same instance on every call, so opening or closing it anywhere affects every
        ''' other user of it.
        ''' </summary>
        Public ReadOnly Property scoDBConnection() As SqlConnection
            Get
                Return m_scoDBConnection
            End Get
        End Property
    End Class
End Namespace
