' Stand-in for Devart's PostgreSQL provider (namespace Devart.Data.PostgreSql), which no registry here serves.
' It holds only the members that clsPGConnection calls and hands their work on to Npgsql.
Namespace Devart.Data.PostgreSql

    Public Class PgSqlConnection
        Friend ReadOnly Inner As New NpgsqlConnection

        ''' <summary>
        ''' In this stub ConnectionString, like CommandText and Connection on PgSqlCommand, can only
        ''' be set, whereas Devart's classes, which derive from the ADO.NET base classes, also let
        ''' it be read.
        ''' </summary>
        Public WriteOnly Property ConnectionString As String
            Set(value As String)
                Inner.ConnectionString = value
            End Set
        End Property

        ' Seconds to wait while opening; 0 waits without limit.
        Public WriteOnly Property ConnectionTimeout As Integer
            Set(value As Integer)
                Inner.ConnectionString = New NpgsqlConnectionStringBuilder(Inner.ConnectionString) With {.Timeout = value}.ConnectionString
            End Set
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Function BeginTransaction(ByVal il As IsolationLevel) As PgSqlTransaction
            Return New PgSqlTransaction(Inner.BeginTransaction(il))
        End Function
    End Class

    Public Class PgSqlTransaction
        Friend ReadOnly Inner As NpgsqlTransaction

        Friend Sub New(ByVal transaction As NpgsqlTransaction)
            Inner = transaction
        End Sub

        Public Sub Commit()
            Inner.Commit()
        End Sub

        Public Sub Rollback()
            Inner.Rollback()
        End Sub

        Public Sub Dispose()
            Inner.Dispose()
        End Sub
    End Class

    Public Class PgSqlCommand
        Friend ReadOnly Inner As New NpgsqlCommand

        Public Sub New()
        End Sub

        Public Sub New(ByVal sql As String, ByVal connection As PgSqlConnection)
            CommandText = sql
            Me.Connection = connection
        End Sub

        Public WriteOnly Property Connection As PgSqlConnection
            Set(value As PgSqlConnection)
                Inner.Connection = value.Inner
            End Set
        End Property

        Public WriteOnly Property Transaction As PgSqlTransaction
            Set(value As PgSqlTransaction)
                Inner.Transaction = value?.Inner
            End Set
        End Property

        Public WriteOnly Property CommandType As CommandType
            Set(value As CommandType)
                Inner.CommandType = value
            End Set
        End Property

        Public WriteOnly Property CommandText As String
            Set(value As String)
                Inner.CommandText = value
            End Set
        End Property

        Public WriteOnly Property CommandTimeout As Integer
            Set(value As Integer)
                Inner.CommandTimeout = value
            End Set
        End Property

        Public Function ExecuteScalar() As Object
            Return Inner.ExecuteScalar()
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function

        ''' <summary>
        ''' Dispose here is a plain method and the stub classes do not implement IDisposable, so a
        ''' Using block over them will not compile, unlike with Devart's classes.
        ''' </summary>
        Public Sub Dispose()
            Inner.Dispose()
        End Sub
    End Class

    Public Class PgSqlDataAdapter
        Friend ReadOnly Inner As New NpgsqlDataAdapter
        Private _selectCommand As PgSqlCommand

        Public Sub New()
        End Sub

        Public Sub New(ByVal command As PgSqlCommand)
            SelectCommand = command
        End Sub

        Public Sub New(ByVal sql As String, ByVal connection As PgSqlConnection)
            Me.New(New PgSqlCommand(sql, connection))
        End Sub

        Public Property SelectCommand As PgSqlCommand
            Get
                Return _selectCommand
            End Get
            Set(value As PgSqlCommand)
                _selectCommand = value
                Inner.SelectCommand = value.Inner
            End Set
        End Property

        Public Function Fill(ByVal dt As DataTable) As Integer
            Return Inner.Fill(dt)
        End Function

        Public Function FillSchema(ByVal dt As DataTable, ByVal schemaType As SchemaType) As DataTable
            Return Inner.FillSchema(dt, schemaType)
        End Function

        Public Sub Dispose()
            Inner.Dispose()
        End Sub
    End Class

    Public Class PgSqlCommandBuilder
        Private ReadOnly Inner As NpgsqlCommandBuilder

        Public Sub New(ByVal adapter As PgSqlDataAdapter)
            Inner = New NpgsqlCommandBuilder(adapter.Inner)
        End Sub

        Public Sub Dispose()
            Inner.Dispose()
        End Sub
    End Class

    ' Runs every statement of a script on its connection, inside the connection's open transaction where there is one.
    Public Class PgSqlScript
        Private ReadOnly Command As PgSqlCommand

        Public Sub New(ByVal script As String, ByVal connection As PgSqlConnection)
            Command = New PgSqlCommand(script, connection)
        End Sub

        Public WriteOnly Property CommandTimeout As Integer
            Set(value As Integer)
                Command.CommandTimeout = value
            End Set
        End Property

        ''' <summary>
        ''' The stub hands the whole script to Npgsql as one command, while Devart's PgSqlScript
        ''' splits it into statements and runs each in turn.
        ''' </summary>
        Public Sub Execute()
            Command.ExecuteNonQuery()
        End Sub

        Public Sub Dispose()
            Command.Dispose()
        End Sub
    End Class

End Namespace
