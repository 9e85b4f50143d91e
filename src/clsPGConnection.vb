Imports Devart.Data.PostgreSql
Imports System.Data

Public Class clsPGConnection

    ''' <summary>
    ''' Shared by every method; ExecuteQuery, ReturnData, Executecommand and TransCommit close it as
    ''' well as any connection passed to them.
    ''' </summary>
    Public Conn As PgSqlConnection
    Dim da As PgSqlDataAdapter

    Dim cmd As PgSqlCommand
    Dim PDataAdap As PgSqlDataAdapter
    ''' <summary>
    ''' PScript, PDataAdap and DT are used only by ExecuteScript_GetDT, which disposes the script
    ''' and adapter and clears DT in its Finally block.
    ''' </summary>
    Dim PScript As PgSqlScript
    Dim DT As DataTable

#Region "Connection Processing"
    ''' <summary>
    ''' Opens only from the Closed state; a connection that is already open is left as it is.
    ''' </summary>
    Private Sub OpenConnection()
        If Conn.State = ConnectionState.Closed Then Conn.Open()
    End Sub
    ''' <summary>
    ''' The connection is opened at once. Later calls close it whenever no transaction is active and
    ''' reopen it on demand.
    ''' </summary>
    Public Sub New(ByVal connectionstr As String)
        Conn = New PgSqlConnection
        Conn.ConnectionString = connectionstr
        Conn.ConnectionTimeout = 0

        If Conn.State = ConnectionState.Closed Then Conn.Open()


    End Sub

    ''' <summary>
    ''' Adopts the caller's connection without opening it, so any Close done by this class also
    ''' closes the caller's object.
    ''' </summary>
    Public Sub New(ByVal PGConn As PgSqlConnection)
        Conn = PGConn
    End Sub


#End Region
#Region "DateFormate Query Condition"
    ''' <summary>
    ''' Produces a two-digit day, an abbreviated month name taken from the current culture and a
    ''' four-digit year. bWithTime adds a 12-hour time with an AM/PM designator. bApos wraps the
    ''' result in single quotes so it can be pasted into SQL as a literal.
    ''' </summary>
    Public Function FormatMyDate(ByVal d As Date, Optional ByVal bApos As Boolean = True, Optional ByVal bWithTime As Boolean = False) As String


        Dim strTime As String = ""
        If bWithTime = True Then strTime = " hh:mm:ss tt"

        If bApos = True Then
            Return "'" & Format(d, "dd-MMM-yyyy" & strTime) & "'"
        Else
            Return Format(d, "dd-MMM-yyyy" & strTime)
        End If

    End Function

#End Region

    ''' <summary>
    ''' Numbered from 1, so an unset variable of this type (0) matches none of the members.
    ''' </summary>
    Public Enum AggregateType
        Sum = 1
        Average = 2
        Minimum = 3
        Maximum = 4
    End Enum

    ''' <summary>
    ''' Returns the first row of the result, or Nothing when there are no rows. Any exception also
    ''' returns Nothing, so a caller cannot tell a failed query from an empty one.
    ''' </summary>
    Public Function ReturnRecord(ByVal sQuery As String, Optional ByRef objTransaction As PgSqlTransaction = Nothing, Optional ByVal bTransBegin As Boolean = False) As DataRow

        Try
            OpenConnection()

            Dim dtRecord As New DataTable
            Dim da As New PgSqlDataAdapter
            Dim cmd As PgSqlCommand
            cmd = New PgSqlCommand
            With cmd
                .Connection = Conn
                .CommandType = CommandType.Text
                .CommandText = sQuery
                .CommandTimeout = 0
                ' The transaction is begun before it is assigned to the command so the command
                ' runs inside it. It reaches the caller through the ByRef argument, and the caller
                ' must end it with TransCommit.
                If bTransBegin Then objTransaction = Conn.BeginTransaction(IsolationLevel.ReadUncommitted)
                .Transaction = objTransaction
            End With
            da.SelectCommand = cmd
            da.Fill(dtRecord)

            ' The connection stays open while a transaction exists, because closing it would
            ' discard that transaction.
            If objTransaction Is Nothing Then
                If Conn.State = ConnectionState.Open Then
                    Conn.Close()
                End If
            End If

            If dtRecord.Rows.Count > 0 Then
                Return dtRecord.Rows(0)
            Else
                Return Nothing
            End If

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' For DBNull or a value whose text is empty, returns "" for String, 0 for the numeric type
    ''' names and False for Boolean. For DateTime it returns Nothing only when bExistCheckBox is
    ''' set. Every other case returns the value unchanged. For example, DBNull with Integer gives 0,
    ''' while "" with DateTime and no check box gives "".
    ''' </summary>
    Public Function CheckNull(ByVal value As Object, ByVal valuetype As Type, Optional ByVal bExistCheckBox As Boolean = False) As Object
        If IsDBNull(value) Or Convert.ToString(value) = "" Then
            Select Case valuetype.Name
                Case "String"
                    Return ""
                Case "Int16", "Int32", "Int64", "Double", "Long", "Decimal"
                    Return 0
                Case "Boolean"
                    Return False
                Case "DateTime", "Date"
                    If bExistCheckBox Then
                        Return Nothing
                    End If
            End Select
        Else
            Return value
        End If

        Return value
    End Function


    ''' <summary>
    ''' Runs ExecuteScalar and converts an empty or null result to a type default through CheckNull.
    ''' For example, a SUM over no rows returns DBNull, which becomes 0 for Decimal. Exceptions are
    ''' rethrown.
    ''' </summary>
    Public Function ReturnData(ByVal sQuery As String, ByVal DataType As Type, Optional ByRef objTransaction As PgSqlTransaction = Nothing, Optional ByVal bTransBegin As Boolean = False, Optional ByVal connection As PgSqlConnection = Nothing) As Object
        Try
            ' Only Conn is opened here. A connection passed in is used as given, so it must
            ' already be open.
            OpenConnection()
            Dim cmd As New PgSqlCommand
            With cmd
                If Conn.State = ConnectionState.Closed Then
                    Conn.Open()
                End If
                If IsNothing(connection) Then
                    .Connection = Conn
                Else
                    .Connection = connection
                End If

                ' The transaction must belong to the same connection as the command, so it uses
                ' the passed connection when one is given and Conn otherwise.
                If bTransBegin Then objTransaction = If(connection, Conn).BeginTransaction(IsolationLevel.ReadUncommitted)
                .CommandTimeout = 0
                .CommandType = CommandType.Text
                .CommandText = sQuery
                .Transaction = objTransaction
                Dim obj As Object
                obj = .ExecuteScalar

                ' With no transaction, both Conn and the passed connection are closed, even when
                ' the command used only one of them.
                If objTransaction Is Nothing Then
                    If Conn.State = ConnectionState.Open Then
                        Conn.Close()
                    End If
                    If connection IsNot Nothing Then
                        If connection.State = ConnectionState.Open Then
                            connection.Close()
                        End If
                    End If

                End If
                Return CheckNull(obj, DataType)
            End With
        Catch ex As Exception

            Throw ex

        End Try

    End Function

#Region "Execute Query"
    ''' <summary>
    ''' Connection is required and is opened if it is closed. Success returns True, and any failure
    ''' is rethrown, so the result is never False.
    ''' </summary>
    Public Function ExecuteQuery(ByVal sQuery As String, ByVal Connection As PgSqlConnection, Optional ByRef ObjTransaction As PgSqlTransaction = Nothing, Optional ByVal bTransBegin As Boolean = False) As Boolean

        Dim cmd As PgSqlCommand
        Try
            OpenConnection()
            If Connection.State = ConnectionState.Closed Then
                Connection.Open()
            End If

            cmd = New PgSqlCommand(sQuery, Connection)

            cmd.CommandType = CommandType.Text
            cmd.CommandTimeout = 0
            If bTransBegin Then ObjTransaction = Connection.BeginTransaction(IsolationLevel.ReadUncommitted)
            cmd.Transaction = ObjTransaction
            cmd.ExecuteNonQuery()

            If ObjTransaction Is Nothing Then
                If Conn.State = ConnectionState.Open Then
                    Conn.Close()
                End If
                If Connection IsNot Nothing Then
                    If Connection.State = ConnectionState.Open Then
                        Connection.Close()
                    End If
                End If
            End If

        Catch ex As Exception
            Throw ex

        End Try
        Return True
    End Function
#End Region

#Region "Create Insert/Update Command"
    ''' <summary>
    ''' Walks the columns in table order and builds matching name and value lists. Autoincrement
    ''' columns that hold DBNull are left out so the database generates them. Other DBNull columns
    ''' appear only through their DataColumn DefaultValue, or as createdby. A non-null authorizedon
    ''' or headauthorizedon becomes now(), and createdby is always written as _variUserId.
    ''' </summary>
    Public Function GenerateInsertQuery(ByVal dr As DataRow, ByVal sTableName As String, Optional ByVal ReturnIdColName As String = "", Optional ByVal VchNoColName As String = Nothing, Optional ByVal iPadding As Integer = Nothing, Optional ByVal _variUserId As Integer = -1) As String

        Dim sFieldNames As String = ""
        Dim sColumnValues As String = ""
        Dim sQuery As String = "INSERT INTO " & sTableName & "("

        For Each dc As DataColumn In dr.Table.Columns
            ' "seriesno" is tested before VchNoColName, so that column name always gets the
            ' @@seriesno placeholder.
            Select Case dc.ColumnName
                Case "seriesno"
                    sColumnValues = sColumnValues & "@@seriesno,"
                    sFieldNames = sFieldNames & dc.ColumnName & ","
                Case VchNoColName
                    sColumnValues = sColumnValues & "@@vchcode,"
                    sFieldNames = sFieldNames & dc.ColumnName & ","
                Case Else
                    If dc.ColumnName = "authorizedon" Then
                        If Not IsDBNull(dr(dc.ColumnName)) Then
                            sColumnValues = sColumnValues & "now(),"
                            sFieldNames = sFieldNames & "authorizedon,"
                            Continue For
                        End If
                    End If
                    If dc.ColumnName = "headauthorizedon" Then
                        If Not IsDBNull(dr(dc.ColumnName)) Then
                            sColumnValues = sColumnValues & "now(),"
                            sFieldNames = sFieldNames & "headauthorizedon,"
                            Continue For
                        End If
                    End If
                    If IsDBNull(dr(dc)) Then

                        If dc.AutoIncrement = False Then

                            ' DataColumn.DefaultValue is DBNull unless a default was set on the
                            ' column, so only columns with a default value contribute here.
                            If Not IsDBNull(dc.DefaultValue) Then
                                sColumnValues += FormatDcValue(dc.DefaultValue, dc.DataType, , dc) & ","
                                sFieldNames = sFieldNames & dc.ColumnName & ","
                            End If

                            If dc.ColumnName = "createdby" Then
                                sColumnValues += _variUserId & ","
                                sFieldNames = sFieldNames & dc.ColumnName & ","
                            End If


                        End If
                    Else
                        If dc.ColumnName = "createdby" Then
                            sColumnValues += _variUserId & ","
                        Else
                            sColumnValues += FormatDcValue(dr(dc), dc.DataType, , dc) & ","
                        End If
                        sFieldNames = sFieldNames & Trim(dc.ColumnName) & ","

                    End If
            End Select

        Next

        ' RRemove drops the trailing comma from each list. For example, "a,b," becomes "a,b".
        sQuery += RRemove(sFieldNames, ",") & ")" & " VALUES (" & RRemove(sColumnValues, ",") & ")"

        ' Collapses every doubled backslash into one across the whole statement, including inside
        ' string literals, so 'x\\y' becomes 'x\y'.
        If sQuery.Contains("\\") Then
            sQuery = Replace(sQuery, "\\", "\")
        End If

        If Len(Trim(ReturnIdColName)) < 1 Then

        Else
            ' RETURNING makes the statement yield the named column, so it can be read with a
            ' scalar call such as ReturnData.
            sQuery += " Returning " & ReturnIdColName
        End If
        ' The branch id is the row's branchid when that column exists and is not null, and 1
        ' otherwise. The placeholders must be replaced before the Null passes below run.
        AttachSeriesInInsertQuery(sQuery, dr, sTableName, iPadding, If(dr.Table.Columns.Contains("branchid") AndAlso Not IsDBNull(dr("branchid")), dr("branchid"), 1))
        SetNullColumn(sQuery)
        SetNullOnDate(sQuery)

        ' Unlike the update builders, the result ends with a semicolon.
        Return sQuery & ";"

    End Function

    ''' <summary>
    ''' LSet cuts the string to the length before the last occurrence of ch. For "a,b," the last
    ''' comma is at position 4, so the result is the first 3 characters, "a,b".
    ''' </summary>
    Public Function RRemove(ByVal sValue As String, ByVal ch As Char)
        Return LSet(sValue, InStrRev(sValue, ch) - 1)
    End Function

    ''' <summary>
    ''' The quoted form is replaced first so that a quoted marker becomes a bare Null, not 'Null'.
    ''' Every occurrence in the statement text is replaced, including one inside a longer literal.
    ''' </summary>
    Public Sub SetNullColumn(ByRef sQuery As String)

        sQuery = Replace(sQuery, "'900000090'", "Null")
        sQuery = Replace(sQuery, "900000090", "Null")

    End Sub

    ''' <summary>
    ''' The quoted pattern matches what FormatMyDate returns without a time for that day under a
    ''' culture with English month abbreviations. A value formatted with a time part does not match.
    ''' </summary>
    Public Sub SetNullOnDate(ByRef sQuery As String)

        sQuery = Replace(sQuery, "01-01-1900", "Null")
        sQuery = Replace(sQuery, "'01-Jan-1900'", "Null")

    End Sub
    ''' <summary>
    ''' Builds SET assignments for every column except ConditionField and "apply". Null columns are
    ''' skipped, so this method can only set Null through marker literals. AddExtraFieldValues is
    ''' appended raw after the last assignment, so it must start with its own comma, as in ",
    ''' modifiedon=now()".
    ''' </summary>
    Public Function GenerateUpdateQuery(ByVal dr As DataRow, ByVal sTableName As String, Optional ByVal ConditionField As String = "", Optional ByVal AddExtraFieldValues As String = "", Optional ByVal bAddAlterId As Boolean = True, Optional ByVal _variUserId As Integer = -1) As String

        Dim sFields As String = ""
        For Each dcCol As DataColumn In dr.Table.Columns
            If ConditionField = dcCol.ColumnName Then
            ElseIf dcCol.ColumnName = "apply" Then
            ElseIf dcCol.ColumnName = "editlog" Then
                If dr.Table.Columns.Contains("isauthorized") Then
                    If IsDBNull(dr("isauthorized")) Then
                        ' Appends to the existing log rather than replacing it. For user 7 this
                        ' gives editlog= COALESCE(editlog,'') || 'E-7-' || now() || chr(13). An
                        ' authorized row gets the 'EA-' prefix instead.
                        sFields += dcCol.ColumnName + "= COALESCE(" + dcCol.ColumnName + ",'') || 'E-" & _variUserId & "-' || now() || chr(13), "
                    ElseIf dr("isauthorized") = True Then
                        sFields += dcCol.ColumnName + "= COALESCE(" + dcCol.ColumnName + ",'') || 'EA-" & _variUserId & "-' || now() || chr(13), "
                    Else
                        sFields += dcCol.ColumnName + "= COALESCE(" + dcCol.ColumnName + ",'') || 'E-" & _variUserId & "-' || now() || chr(13), "
                    End If
                Else
                    sFields += dcCol.ColumnName + "= COALESCE(" + dcCol.ColumnName + ",'') || 'E-" & _variUserId & "-' || now() || chr(13), "
                End If

            Else
                ' DBNull values are left out; the AllowDBNull branch adds nothing.
                If Not IsDBNull(dr(dcCol)) Then
                    sFields += dcCol.ColumnName & "=" & FormatDcValue(dr(dcCol), dcCol.DataType, , dcCol) & ","
                ElseIf dcCol.AllowDBNull = True Then

                End If
            End If

        Next


        sFields = "UPDATE " & sTableName & " SET " & RRemove(sFields, ",")
        If Not AddExtraFieldValues.Trim = "" Then
            sFields += AddExtraFieldValues.Trim
        End If
        If sFields.Contains("\\") Then
            sFields = Replace(sFields, "\\", "\")
        End If
        ' The WHERE clause is added only when the condition column has a value; otherwise the
        ' statement is returned without one.
        If Len(Trim(ConditionField)) > 0 Then
            Dim dcCond As DataColumn = dr.Table.Columns(ConditionField)
            If Not IsDBNull(dr(dcCond)) And dcCond IsNot Nothing Then
                sFields += " WHERE " & ConditionField & "=" & FormatDcValue(dr(dcCond), dcCond.DataType, , dcCond)
            End If
        End If

        SetNullColumn(sFields)
        SetNullOnDate(sFields)
        ' Unlike GenerateInsertQuery, no semicolon is appended.
        Return sFields

    End Function

    ''' <summary>
    ''' Conn is not opened here; the adapter's Fill opens a closed connection itself and closes it
    ''' afterwards. A caller-supplied adapter gets the new SelectCommand plus a command builder, so
    ''' a later Update on it can generate its own statements. Errors return Nothing.
    ''' </summary>
    Public Function ReturnDataTable(ByVal sQuery As String, Optional ByRef da As PgSqlDataAdapter = Nothing, Optional ByVal bSchema As Boolean = False, Optional ByRef dta As DataTable = Nothing, Optional ByVal objTransaction As PgSqlTransaction = Nothing) As DataTable

        Try
            Dim dt As New DataTable
            Dim cmd As PgSqlCommand
            Dim da1 As PgSqlDataAdapter
            Dim cb As PgSqlCommandBuilder
            cmd = New PgSqlCommand(sQuery, Conn)
            cmd.CommandTimeout = 0
            cmd.Transaction = objTransaction
            If da Is Nothing Then
                da1 = New PgSqlDataAdapter(cmd)
            Else
                da1 = da
                da1.SelectCommand = cmd
                cb = New PgSqlCommandBuilder(da1)
            End If

            ' FillSchema loads keys and column constraints into the table before any rows arrive.
            If bSchema Then da1.FillSchema(dt, SchemaType.Source)
            da1.Fill(dt)

            If objTransaction Is Nothing Then
                ' Closes Conn when no transaction is in use, including a Conn left open by earlier
                ' calls.
                If Conn.State = ConnectionState.Open Then Conn.Close()
            End If
            Return dt
        Catch ex As Exception
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' With no dta, fills and returns a new table. With dta, the rows go into the caller's table
    ''' and the function returns Nothing. Errors are shown in a message box instead of being thrown.
    ''' </summary>
    Public Function ReturnDataTable2(ByVal sQuery As String, Optional ByRef da As PgSqlDataAdapter = Nothing, Optional ByVal bSchema As Boolean = False, Optional ByRef dta As DataTable = Nothing, Optional ByVal M_formval As String = "") As DataTable

        Dim dt As DataTable = Nothing
        Dim cmd As PgSqlCommand = Nothing
        Dim adp As PgSqlDataAdapter = Nothing
        Dim cb As PgSqlCommandBuilder = Nothing
        Try

            cmd = New PgSqlCommand(sQuery, Conn)
            cmd.CommandTimeout = 0
            If dta Is Nothing Then

                dt = New DataTable

                If da Is Nothing Then
                    adp = New PgSqlDataAdapter(cmd)
                Else
                    adp = da
                    adp.SelectCommand = cmd
                    cb = New PgSqlCommandBuilder(adp)
                End If

                If bSchema Then adp.FillSchema(dt, SchemaType.Source)

                adp.Fill(dt)
                Return dt
            Else
                If da Is Nothing Then
                    adp = New PgSqlDataAdapter(cmd)
                Else
                    adp = da
                    adp.SelectCommand = cmd
                    cb = New PgSqlCommandBuilder(adp)
                End If
                If bSchema Then adp.FillSchema(dta, SchemaType.Source)

                adp.Fill(dta)

            End If

        Catch ex As Exception
            MsgBox(ex.Message, , "Connection DLL - Function ReturnDataTable()")
        Finally
            ' Unless M_formval is "multimaster", the adapter, the command builder and the command
            ' are disposed, and the caller's ByRef adapter is disposed and set to Nothing. With
            ' "multimaster" all of them are kept.
            If M_formval <> "multimaster" Then
                adp.Dispose()
                If da IsNot Nothing Then
                    da.Dispose()
                    da = Nothing
                End If
                If dt IsNot Nothing Then
                    dt.Dispose()
                    dt = Nothing
                End If
                cmd.Dispose()
                cmd = Nothing

                If cb IsNot Nothing Then
                    cb.Dispose()
                    cb = Nothing
                End If
            End If

        End Try

    End Function
#End Region

#Region "Add Fuctions"

    ''' <summary>
    ''' Converts a value to SQL literal text, choosing by the type name. Strings have runs of spaces
    ''' collapsed and single quotes doubled, so "O'Neil  Ltd" becomes 'O''Neil Ltd'. Numbers and
    ''' Booleans are returned unchanged for the caller to concatenate. Types not listed return
    ''' DBNull.Value.
    ''' </summary>
    Public Function FormatDcValue(ByVal Value As Object, ByVal ValueType As System.Type, Optional ByVal bChangeCase As Boolean = False, Optional ByVal dc1 As DataColumn = Nothing) As Object

        If Not IsDBNull(Value) Then
            Select Case ValueType.Name
                Case "String"
                    Do While (Value.ToString.Contains("  "))
                        Value = Replace(Value, "  ", " ")
                    Loop
                    If bChangeCase = True Then Value = StrConv(Value, VbStrConv.ProperCase)
                    Return "'" & Replace(Value, "'", "''") & "'"
                Case "Int16", "Int32", "Int64", "Double", "Long", "Decimal"
                    Return Value
                Case "Boolean"
                    Return Value
                Case "DateTime"
                    ' A DateTime value needs dc1. A column left at the default mode,
                    ' UnspecifiedLocal, takes the date-only branch; only Unspecified keeps the
                    ' time.
                    If dc1.DateTimeMode = DataSetDateTime.Unspecified Then
                        Return FormatMyDate(Value, True, True)
                    Else
                        Return FormatMyDate(Value)
                    End If
                Case Else
                    Return DBNull.Value
            End Select
        Else
            Return Value
        End If

    End Function

    ''' <summary>
    ''' Builds gen_series(first, 'table', padding, 'seriescode'). first is the branch id when the
    ''' row has branchid, itemid for prod_bom, and Null otherwise. Nothing for an Integer is 0,
    ''' which selects a padding of 5. For example, branch 2, table sale and series code INV give
    ''' gen_series(2,'sale',5,'INV').
    ''' </summary>
    Public Sub AttachSeriesInInsertQuery(ByRef sQuery As String, ByVal dr As DataRow, ByVal tablename As String, Optional ByVal iPadding As Integer = Nothing, Optional ByVal _variBranchId As Integer = 1)

        Dim sGenSeries As String
        Dim SeriesNoStr As String = ""

        If dr.Table.Columns.Contains("branchid") Then
            sGenSeries = "gen_series(" & _variBranchId & ",'" & Replace(tablename, "'", "''") & "'," & IIf(iPadding = 0, 5, iPadding) & ",'"
        ElseIf tablename = "prod_bom" Then
            sGenSeries = "gen_series(" & dr.Item("itemid") & ",'" & Replace(tablename, "'", "''") & "'," & IIf(iPadding = 0, 5, iPadding) & ",'"
        Else
            sGenSeries = "gen_series(Null" & ",'" & Replace(tablename, "'", "''") & "'," & IIf(iPadding = 0, 5, iPadding) & ",'"
        End If

        ' The closing quote and parenthesis of the call are added only when the row has a seriesno
        ' column. A missing or null seriescode gives an empty code.
        If dr.Table.Columns.Contains("seriesno") Then
            If dr.Table.Columns.Contains("seriescode") Then
                If IsDBNull(dr("seriescode")) Then
                    SeriesNoStr = "''"
                    sGenSeries += "')"
                Else
                    Dim sSeriesCode As String = Replace(Convert.ToString(dr("seriescode")), "'", "''")
                    SeriesNoStr = "'" & sSeriesCode & "'"
                    sGenSeries = sGenSeries + sSeriesCode & "')"
                End If
            Else
                SeriesNoStr = "''"
                sGenSeries += "')"
            End If
        End If

        ' seriesno receives the generated series converted to a number, and the voucher column
        ' receives the series code concatenated with the same call. stor_itemmaster keeps its
        ' @@vchcode text unchanged.
        sQuery = Replace(sQuery, "@@seriesno", "to_number(" & sGenSeries & ",'99999999999')")
        If tablename <> "stor_itemmaster" Then sQuery = Replace(sQuery, "@@vchcode", SeriesNoStr & " || " & sGenSeries)

    End Sub

    ''' <summary>
    ''' Returns the raw ExecuteScalar result: Nothing when no row comes back and DBNull for a null
    ''' value, with no CheckNull conversion and no exception handling.
    ''' </summary>
    Public Function GetSingleData(ByVal sQuery As String, Optional ByRef objtransaction As PgSqlTransaction = Nothing, Optional ByVal bStartTrans As Boolean = False) As Object

        Dim cmd As New PgSqlCommand
        With cmd


            If Conn.State = ConnectionState.Closed Then
                Conn.Open()
            End If

            .Connection = Conn

            .CommandType = CommandType.Text
            .CommandText = sQuery
            If bStartTrans Then objtransaction = Conn.BeginTransaction(IsolationLevel.ReadUncommitted)
            .Transaction = objtransaction
            Dim obj As Object
            obj = .ExecuteScalar
            If objtransaction Is Nothing Then
                If Conn.State = ConnectionState.Open Then
                    Conn.Close()
                End If
            End If

            Return obj
        End With

    End Function

    ''' <summary>
    ''' Sets the autoincrement flag and seed on the column itself, then makes it the table's only
    ''' key column.
    ''' </summary>
    Public Sub CreatePrimaryKey(ByVal PrimaryCol As DataColumn, ByVal dt As DataTable, Optional ByVal bAutoIncrement As Boolean = True, Optional ByVal iAutoSeed As Integer = 1)

        Dim dcCol(0) As DataColumn
        dcCol(0) = PrimaryCol
        dcCol(0).AutoIncrement = bAutoIncrement
        dcCol(0).AutoIncrementSeed = iAutoSeed
        dt.PrimaryKey = dcCol

    End Sub

    ''' <summary>
    ''' Copies the columns into a new array of the same length, so later changes to the caller's
    ''' array do not change the key.
    ''' </summary>
    Public Sub CreatePrimaryKey(ByVal PrimaryCol() As DataColumn, ByVal dt As DataTable)
        Dim dcPk(UBound(PrimaryCol)) As DataColumn
        For i As Integer = 0 To UBound(dcPk)
            dcPk(i) = PrimaryCol(i)
        Next
        dt.PrimaryKey = dcPk
    End Sub

    ''' <summary>
    ''' Unlike GenerateUpdateQuery, this includes ConditionField and "apply" in the SET list and
    ''' writes =Null for nullable null columns. Null seriescode, seriesno, createdby and createdon
    ''' are left out, as are null non-nullable columns. Only SetNullColumn runs afterwards, so 1900
    ''' date literals stay as they are.
    ''' </summary>
    Public Function GenerateUpdateQueryWithSetNull(ByVal dr As DataRow, ByVal sTableName As String, Optional ByVal ConditionField As String = "", Optional ByVal extraEditLogSting As String = Nothing) As String

        Dim sFields As String = ""
        For Each dcCol As DataColumn In dr.Table.Columns

            If dcCol.ColumnName = "editlog" Then
                If dr.Table.Columns.Contains("isauthorized") Then
                    If IsDBNull(dr("isauthorized")) Then
                        ' The log entry has no user id. extraEditLogSting is inserted raw after
                        ' chr(13), so it must continue the SQL expression, for example "||
                        ' 'note'".
                        sFields += dcCol.ColumnName + "= COALESCE(" + dcCol.ColumnName + ",'') || 'E--' || now() || chr(13) " + IIf(Not extraEditLogSting Is Nothing, extraEditLogSting, "") + ", "
                    ElseIf dr("isauthorized") = True Then
                        sFields += dcCol.ColumnName + "= COALESCE(" + dcCol.ColumnName + ",'') || 'EA--' || now() || chr(13)" + IIf(Not extraEditLogSting Is Nothing, extraEditLogSting, "") + ", "
                    Else
                        sFields += dcCol.ColumnName + "= COALESCE(" + dcCol.ColumnName + ",'') || 'E--' || now() || chr(13)" + IIf(Not extraEditLogSting Is Nothing, extraEditLogSting, "") + ", "
                    End If
                Else
                    sFields += dcCol.ColumnName + "= COALESCE(" + dcCol.ColumnName + ",'') || 'E--' || now() || chr(13)" + IIf(Not extraEditLogSting Is Nothing, extraEditLogSting, "") + ", "
                End If

            ElseIf Not IsDBNull(dr(dcCol)) Then
                sFields += dcCol.ColumnName & "=" & FormatDcValue(dr(dcCol), dcCol.DataType, , dcCol) & ","
            Else
                If (dcCol.ColumnName.Equals("seriescode") Or dcCol.ColumnName.Equals("seriesno") Or dcCol.ColumnName.Equals("createdby") Or dcCol.ColumnName.Equals("createdon")) Then

                ElseIf dcCol.AllowDBNull Then
                    sFields += dcCol.ColumnName & "=Null,"
                End If
            End If

        Next
        If sFields.Contains("\") Then
            sFields = Replace(sFields, "\", "\")
        End If
        sFields = "UPDATE " & sTableName & " SET " & RRemove(sFields, ",")
        If Len(Trim(ConditionField)) > 0 Then
            Dim dcCond As DataColumn = dr.Table.Columns(ConditionField)
            If Not IsDBNull(dr(dcCond)) Then
                sFields += " WHERE " & ConditionField & "=" & FormatDcValue(dr(dcCond), dcCond.DataType, , dcCond)
            End If
        End If
        SetNullColumn(sFields)
        Return sFields

    End Function

    ''' <summary>
    ''' Runs a command the caller built, such as one with parameters, on Connection. It opens and
    ''' closes connections the same way ExecuteQuery does.
    ''' </summary>
    Public Sub Executecommand(ByVal cmd As PgSqlCommand, ByVal Connection As PgSqlConnection, Optional ByRef ObjTransaction As PgSqlTransaction = Nothing, Optional ByVal bTransBegin As Boolean = False)

        Try
            With cmd
                .Connection = Connection
                If Connection.State = ConnectionState.Closed Then
                    Connection.Open()
                End If
                .CommandTimeout = 0
                If bTransBegin Then ObjTransaction = Connection.BeginTransaction(IsolationLevel.ReadUncommitted)
                .Transaction = ObjTransaction
                .ExecuteNonQuery()

                If ObjTransaction Is Nothing Then
                    If Conn.State = ConnectionState.Open Then
                        Conn.Close()
                    End If
                    If Connection IsNot Nothing Then
                        If Connection.State = ConnectionState.Open Then
                            Connection.Close()
                        End If
                    End If
                End If
            End With


        Catch ex As Exception
            Throw ex
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Rolls back unless bcommit is True. Afterwards it closes Conn and any connection passed in,
    ''' so later calls reopen them on demand.
    ''' </summary>
    Public Sub TransCommit(ByVal objtransaction As PgSqlTransaction, Optional ByVal bcommit As Boolean = False, Optional ByVal connection As PgSqlConnection = Nothing)
        Try
            If bcommit Then
                objtransaction.Commit()
            Else
                objtransaction.Rollback()
            End If

            If Conn.State = ConnectionState.Open Then
                Conn.Close()
            End If

            If connection IsNot Nothing Then
                If connection.State = ConnectionState.Open Then
                    connection.Close()
                End If
            End If

        Catch ex As Exception
            Throw ex
        End Try


    End Sub

    Public Function ExecuteScript_GetDT(ByVal PStrQuery As String, Optional ByVal QueryDelimiter As String = "$~", Optional ByVal IsHandleError As Boolean = False) As DataTable

        Try
            If (Not Conn Is Nothing) And Conn.State = ConnectionState.Closed Then
                Conn.Open()
            End If

            ' Split uses text comparison. With exactly two parts, the first runs as a script and
            ' the second is filled as the result. With one part, that part is the query. With
            ' three or more parts, only the last part runs.
            Dim arrQry() As String = Split(PStrQuery, QueryDelimiter, , CompareMethod.Text)
            Dim iQueryCount As Integer = arrQry.Length
            If iQueryCount = 2 Then
                PScript = New PgSqlScript(arrQry(0), Conn)
                PScript.CommandTimeout = 0
                PScript.Execute()
            End If

            PDataAdap = New PgSqlDataAdapter(arrQry(iQueryCount - 1), Conn)
            PDataAdap.SelectCommand.CommandTimeout = 0
            DT = New DataTable
            PDataAdap.Fill(DT)

            ' The returned reference stays valid after DT is set to Nothing in Finally, because
            ' the caller holds its own reference. Conn is left open.
            Return DT
        Catch ex As Exception
            If IsHandleError Then
                IsHandleError = False
            End If
            Throw ex
        Finally
            PStrQuery = Nothing
            If Not PScript Is Nothing Then
                PScript.Dispose()
            End If

            If Not PDataAdap Is Nothing Then
                PDataAdap.Dispose()
            End If
            DT = Nothing
        End Try

    End Function
    ''' <summary>
    ''' PgSqlScript runs several statements in one call. Unlike the other methods, a transaction
    ''' begun here uses ReadCommitted. Exceptions are swallowed and reported as False.
    ''' </summary>
    Public Function ExecuteMultipleQueries(ByVal squery As String, ByVal connection As PgSqlConnection, Optional ByRef objtrans As PgSqlTransaction = Nothing, Optional ByVal btransbegin As Boolean = False, Optional ByVal bcommit As Boolean = False)

        Dim script As PgSqlScript = Nothing
        Try

            If connection.State = ConnectionState.Closed Then connection.Open()

            script = New PgSqlScript(squery, connection)
            script.CommandTimeout = 0

            If btransbegin Then
                objtrans = connection.BeginTransaction(IsolationLevel.ReadCommitted)
            End If

            script.Execute()

            ' Only with bcommit does this method finish the transaction itself, committing it, or
            ' rolling it back on error, then disposing it and closing the connection. Otherwise
            ' the transaction and connection stay open for TransCommit.
            If bcommit = True Then
                objtrans.Commit()
            End If

            Return True

        Catch ex As Exception
            If bcommit = True Then
                objtrans.Rollback()
            End If
            Return False
        Finally
            script.Dispose()
            If bcommit = True Then
                objtrans.Dispose()
                connection.Close()
            End If
        End Try

    End Function

#End Region

End Class
