Imports System.Data.SqlClient

''' <summary>
''' Holds the SqlClient connection string of the station database, given whole or built from
''' server, database, user, password and time-out (integrated security without a user).
''' </summary>
Public Class clsConnection
    Private m_Builder As SqlConnectionStringBuilder

    Public Sub New(ByVal ConnectionString As String)
        m_Builder = New SqlConnectionStringBuilder(ConnectionString)
    End Sub

    Public Sub New(ByVal ServerName As String, ByVal DataSource As String, ByVal USERID As String, ByVal Password As String, Optional ByVal TimeOut As Integer = 15)
        Me.New(ServerName, DataSource, TimeOut)
        m_Builder.IntegratedSecurity = False
        m_Builder.UserID = USERID
        m_Builder.Password = Password
    End Sub

    Public Sub New(ByVal ServerName As String, ByVal DataSource As String, Optional ByVal TimeOut As Integer = 15)
        m_Builder = New SqlConnectionStringBuilder
        m_Builder.DataSource = ServerName
        m_Builder.InitialCatalog = DataSource
        m_Builder.IntegratedSecurity = True
        m_Builder.ConnectTimeout = TimeOut
    End Sub

    Public ReadOnly Property ConnectionString As String
        Get
            Return m_Builder.ConnectionString
        End Get
    End Property

    Public ReadOnly Property ServerName As String
        Get
            Return m_Builder.DataSource
        End Get
    End Property
End Class
