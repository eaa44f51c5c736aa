' Stand-in for the maker's SBSTools.SqlAccess and the SQL Server database behind it, which can't
' run here. A database is a folder of XML files, one per table (DataTable.WriteXml with its
' schema), named by the connection string; it is held in memory as a DataSet and a changed table
' is saved back to its file. SQL runs on the DataTables: SELECT [TOP n] *|count(*) AS x FROM t
' [WHERE …] [ORDER BY …] and UPDATE t SET c = v WHERE …; SELECT * FROM ksmaster.dbo.kstf_X(…)
' computes the function's rows from the tables and its arguments, and WHERE/ORDER BY apply to them
' (StandInRoutines). EXEC …kspr_X … is written to the table Journal with its routine, and the
' procedures whose bookings the code reads back also store them.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace SBSTools

    Public Class SqlAccess
        Public Shared Event OnLog(ByVal Sender As Object, ByVal ALogType As String, ByVal ALogText As String)

        ''' <summary>
        ''' Opens ACon on the database folder AConnectionString, creating the connection when it is
        ''' missing or names another folder. Returns "" or the error text.
        ''' </summary>
        Public Shared Function DBOpen(ByRef ACon As IDbConnection, ByVal AConnectionString As String, ByVal AConTyp As String) As String
            Try
                If ACon Is Nothing OrElse ACon.ConnectionString <> AConnectionString Then
                    ACon = New StandInConnection With {.ConnectionString = AConnectionString}
                End If
                If ACon.State <> ConnectionState.Open Then ACon.Open()
                Return ""
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Runs a statement on the command's connection, or on SysVar.DBCon. False when it fails.
        ''' </summary>
        Public Shared Function SQLDirect(ByVal ASql As String, ByVal ARoutine As String, Optional ByVal ACmd As IDbCommand = Nothing,
                                         Optional ByVal AText As String = "", Optional ByVal AShowMsg As Boolean = False) As Boolean
            Return Run(ASql, ARoutine, ACmd, "Result") IsNot Nothing
        End Function

        ''' <summary>
        ''' Runs a query and returns a DataSet holding its rows as the table ATable; Nothing when it
        ''' fails. AResult gets the number of rows.
        ''' </summary>
        Public Shared Function GetDataSql(ByVal ATable As String, ByVal ASql As String, ByRef AResult As Object, ByVal ACmd As IDbCommand,
                                          ByVal AText As String, ByVal AParam As Object) As DataSet
            Dim lTable As DataTable = Run(ASql, ATable, ACmd, ATable)
            If lTable Is Nothing Then Return Nothing
            Dim lDs As New DataSet
            lDs.Tables.Add(lTable)
            AResult = lTable.Rows.Count
            Return lDs
        End Function

        Friend Shared Sub Log(ByVal ALogType As String, ByVal ALogText As String)
            RaiseEvent OnLog(Nothing, ALogType, ALogText)
        End Sub

        Private Shared Function Run(ByVal ASql As String, ByVal ARoutine As String, ByVal ACmd As IDbCommand, ByVal AResultName As String) As DataTable
            Try
                Dim lCon As StandInConnection = TryCast(If(ACmd IsNot Nothing, ACmd.Connection, SysVar.DBCon), StandInConnection)
                If lCon Is Nothing OrElse lCon.State <> ConnectionState.Open Then
                    Throw New InvalidOperationException("The connection is not open.")
                End If
                Return lCon.Execute(ASql, ARoutine, AResultName)
            Catch ex As Exception
                Log("SQLErr", ARoutine & ": " & ex.Message & " [" & ASql & "]")
                Return Nothing
            End Try
        End Function
    End Class

    ''' <summary>
    ''' The stand-in's connection: ConnectionString is the database folder.
    ''' </summary>
    Public Class StandInConnection
        Implements IDbConnection

        Private mState As ConnectionState = ConnectionState.Closed
        Public Property ConnectionString As String = "" Implements IDbConnection.ConnectionString
        ''' <summary>The tables, loaded on Open.</summary>
        Public Property Data As DataSet

        Public ReadOnly Property State As ConnectionState Implements IDbConnection.State
            Get
                Return mState
            End Get
        End Property

        Public Sub Open() Implements IDbConnection.Open
            If Not IO.Directory.Exists(ConnectionString) Then
                Throw New IO.DirectoryNotFoundException("Database not found: " & ConnectionString)
            End If
            Data = New DataSet("DB") With {.Locale = CultureInfo.CurrentCulture}
            For Each lFile As String In IO.Directory.GetFiles(ConnectionString, "*.xml")
                Dim lDs As New DataSet With {.Locale = CultureInfo.CurrentCulture}
                lDs.ReadXml(lFile, XmlReadMode.ReadSchema)
                For Each lTable As DataTable In lDs.Tables.Cast(Of DataTable).ToList
                    lDs.Tables.Remove(lTable)
                    Data.Tables.Add(lTable)
                Next
            Next
            mState = ConnectionState.Open
        End Sub

        Public Sub Close() Implements IDbConnection.Close
            mState = ConnectionState.Closed
        End Sub

        Public Function CreateCommand() As IDbCommand Implements IDbConnection.CreateCommand
            Return New StandInCommand With {.Connection = Me}
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ''' <summary>
        ''' Writes the table back to its file in the database folder.
        ''' </summary>
        Public Sub Save(ByVal ATable As DataTable)
            ATable.WriteXml(IO.Path.Combine(ConnectionString, ATable.TableName & ".xml"), XmlWriteMode.WriteSchema)
        End Sub

        Friend Function Table(ByVal AName As String) As DataTable
            Dim lTable As DataTable = Data.Tables(AName)
            If lTable Is Nothing Then Throw New DataException("Invalid object name '" & AName & "'.")
            Return lTable
        End Function

        Friend Function Execute(ByVal ASql As String, ByVal ARoutine As String, ByVal AResultName As String) As DataTable
            Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            Dim lSql As String = Regex.Replace(ASql.Trim, """([^""]*)""", Function(AM As Match) "'" & AM.Groups(1).Value.Replace("'", "''") & "'")
            Dim lM As Match = Regex.Match(lSql, "^exec\s+(?:\w+\.\w*\.)?(\w+)", Opt)
            If lM.Success Then
                Dim lJournal As DataTable = Data.Tables("Journal")
                If lJournal Is Nothing Then
                    lJournal = Data.Tables.Add("Journal")
                    lJournal.Columns.Add("Zeit", GetType(Date))
                    lJournal.Columns.Add("Prozedur")
                    lJournal.Columns.Add("Routine")
                    lJournal.Columns.Add("Statement")
                End If
                lJournal.Rows.Add(Now, lM.Groups(1).Value, ARoutine, ASql)
                Save(lJournal)
                StandInRoutines.Procedure(Me, lM.Groups(1).Value, StandInRoutines.Args(lSql.Substring(lM.Length)))
                Return New DataTable(AResultName)
            End If

            ' SQL Server also accepts an UPDATE without WHERE, which changes every row. This
            ' pattern requires WHERE, so such a statement falls through to the final
            ' NotSupportedException, is logged, and SQLDirect returns False.
            lM = Regex.Match(lSql, "^update\s+(?<table>\w+)\s+set\s+(?<set>.+?)(?<!\w)where\b(?<where>.*)$", Opt)
            If lM.Success Then
                Dim lTable As DataTable = Table(lM.Groups("table").Value)
                Dim lRows As DataRow() = lTable.Select(Unprefix(lM.Groups("where").Value, lTable.TableName))
                For Each lSet As Match In Regex.Matches(Unprefix(lM.Groups("set").Value, lTable.TableName), "(?<col>\w+)\s*=\s*(?<val>'(?:[^']|'')*'|[^,\s]+)")
                    Dim lValue As String = lSet.Groups("val").Value
                    Dim lObj As Object = If(lValue.StartsWith("'"), lValue.Substring(1, lValue.Length - 2).Replace("''", "'"), CObj(lValue))
                    For Each lRow As DataRow In lRows
                        lRow(lSet.Groups("col").Value) = lObj
                    Next
                Next
                Save(lTable)
                Dim lResult As New DataTable(AResultName)
                lResult.Columns.Add("Count", GetType(Integer))
                lResult.Rows.Add(lRows.Length)
                Return lResult
            End If

            lM = Regex.Match(lSql, "^select\s+(?:top\s+(?<top>\d+)\s+)?(?<cols>.+?)\s+from\s+(?:\w+\.\w*\.)?(?<table>\w+)\s*(?<args>\(.*?\))?\s*" &
                             "(?:where\b(?<where>.*?))?\s*(?:order\s+by\s+(?<order>.*))?$", Opt)
            If lM.Success Then
                Dim lTable As DataTable = If(lM.Groups("args").Success, StandInRoutines.TableFunction(Me, lM.Groups("table").Value, StandInRoutines.Args(lM.Groups("args").Value)),
                                             Table(lM.Groups("table").Value))
                Dim lRows As DataRow() = lTable.Select(Unprefix(lM.Groups("where").Value, lTable.TableName), Unprefix(lM.Groups("order").Value, lTable.TableName))
                If lM.Groups("top").Success Then lRows = lRows.Take(CInt(lM.Groups("top").Value)).ToArray
                Dim lCount As Match = Regex.Match(lM.Groups("cols").Value.Trim, "^count\(\*\)\s+as\s+(\w+)$", Opt)
                Dim lResult As DataTable
                If lCount.Success Then
                    lResult = New DataTable(AResultName)
                    lResult.Columns.Add(lCount.Groups(1).Value, GetType(Integer))
                    lResult.Rows.Add(lRows.Length)
                ElseIf lM.Groups("cols").Value.Trim = "*" Then
                    lResult = lTable.Clone
                    lResult.TableName = AResultName
                    For Each lRow As DataRow In lRows
                        lResult.ImportRow(lRow)
                    Next
                Else
                    ' SQL Server can select named columns and expressions. This stub returns only
                    ' every column (*) or a single count(*) AS name.
                    Throw New NotSupportedException("Only * and count(*) can be selected.")
                End If
                Return lResult
            End If
            Throw New NotSupportedException("Statement not supported.")
        End Function

        ''' <summary>
        ''' Drops the table name before column names ("POS.KLAKURZ" is "KLAKURZ").
        ''' </summary>
        Private Shared Function Unprefix(ByVal AText As String, ByVal ATable As String) As String
            Return Regex.Replace(AText, "\b" & ATable & "\.(?=\w)", "", RegexOptions.IgnoreCase).Trim
        End Function

        ''' <summary>
        ''' Unlike a SQL Server connection, this stub offers no transactions, and changing the
        ''' database throws.
        ''' </summary>
        Public Function BeginTransaction() As IDbTransaction Implements IDbConnection.BeginTransaction
            Throw New NotSupportedException
        End Function
        Public Function BeginTransaction(ByVal il As IsolationLevel) As IDbTransaction Implements IDbConnection.BeginTransaction
            Throw New NotSupportedException
        End Function
        Public Sub ChangeDatabase(ByVal databaseName As String) Implements IDbConnection.ChangeDatabase
            Throw New NotSupportedException
        End Sub
        Public ReadOnly Property ConnectionTimeout As Integer Implements IDbConnection.ConnectionTimeout
        Public ReadOnly Property Database As String Implements IDbConnection.Database
    End Class

    ''' <summary>
    ''' The stand-in's command: it only carries its connection to SqlAccess.
    ''' </summary>
    Public Class StandInCommand
        Implements IDbCommand

        Public Property Connection As IDbConnection Implements IDbCommand.Connection
        Public Property CommandText As String Implements IDbCommand.CommandText
        Public Property CommandTimeout As Integer Implements IDbCommand.CommandTimeout
        Public Property CommandType As CommandType Implements IDbCommand.CommandType
        Public Property Transaction As IDbTransaction Implements IDbCommand.Transaction
        Public Property UpdatedRowSource As UpdateRowSource Implements IDbCommand.UpdatedRowSource
        Public ReadOnly Property Parameters As IDataParameterCollection Implements IDbCommand.Parameters

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection = Nothing
        End Sub
        Public Sub Cancel() Implements IDbCommand.Cancel
            Throw New NotSupportedException
        End Sub
        Public Sub Prepare() Implements IDbCommand.Prepare
            Throw New NotSupportedException
        End Sub
        Public Function CreateParameter() As IDbDataParameter Implements IDbCommand.CreateParameter
            Throw New NotSupportedException
        End Function
        ''' <summary>
        ''' ExecuteNonQuery, ExecuteReader and ExecuteScalar throw here, while a real SQL Server
        ''' command would run its CommandText. In this stub, statements run only through
        ''' SqlAccess.SQLDirect and GetDataSql.
        ''' </summary>
        Public Function ExecuteNonQuery() As Integer Implements IDbCommand.ExecuteNonQuery
            Throw New NotSupportedException
        End Function
        Public Function ExecuteReader() As IDataReader Implements IDbCommand.ExecuteReader
            Throw New NotSupportedException
        End Function
        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As IDataReader Implements IDbCommand.ExecuteReader
            Throw New NotSupportedException
        End Function
        Public Function ExecuteScalar() As Object Implements IDbCommand.ExecuteScalar
            Throw New NotSupportedException
        End Function
    End Class

End Namespace
