' Wraps SqlClient around one connection, one command and one reader held in public fields, so
' calls made in sequence share them. Queries return rows as an ArrayList of Object arrays. A
' stored procedure runs either in one call, through SpExec and a delegate that adds parameters, or
' in steps, through spExecB, ParamSqlSet and SpExecE. The bOpen flags decide whether a method
' opens and closes the connection itself or uses one the caller opened with Open. Execution is
' retried once through CheckNetworkError when the first failure looks like a lost network
' connection.
Imports System.Data.SqlClient
Imports Mitetia.Logging

':::CDb:::

Public Class CDb

    ''' <summary>
    ''' Rows read by the last getResultSetEx or getResultSetofSet call, summed over all result sets
    ''' in the latter.
    ''' </summary>
    Public m_nRowsRead As Integer
    Public m_strConn As String
    Public m_vArrayList As ArrayList
    ''' <summary>
    ''' Holds a single Object array of column names, taken when the first row is read, so it stays
    ''' Nothing when the result has no rows.
    ''' </summary>
    Public m_vArrayListCol As ArrayList
    Public m_vSqlConnection As SqlConnection
    Public m_vSqlCommand As SqlCommand
    Public m_vSqlDataReader As SqlDataReader
    Public m_vSqlParameter As SqlParameter
    ''' <summary>
    ''' Shared default connection string; each new instance copies it, and CheckNetworkError
    ''' reconnects with it rather than with the instance's copy.
    ''' </summary>
    Public Shared m_gstrConn As String

    Public Sub New()
        Me.m_strConn = CDb.m_gstrConn
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row as a string, or "" when there is no row or the
    ''' value is DBNull.
    ''' </summary>
    Public Function getSingleValueAsString(ByVal strSelect As String, ByVal bOpen As Boolean) As String
        Dim arrayList As ArrayList
        arrayList = Me.getResultSet(strSelect, bOpen)
        If (arrayList.Count < 1 OrElse arrayList(0)(0) Is DBNull.Value) Then
            Return ""
        End If
        Return arrayList(0)(0)
    End Function

    Public Sub Open(ByVal strConn As String)
        ' An empty string falls back to the instance's connection string; any open reader and
        ' connection are closed before the new connection replaces them.
        If (strConn = "") Then strConn = m_strConn
        Me.Close()
        Me.m_vSqlConnection = New SqlConnection(strConn)

        Try
            Me.m_vSqlConnection.Open()

        Catch ex As Exception
            ' The exception text is cut to at most 256 characters for the log, and the original
            ' exception is then rethrown.
            Dim strLogX As String = ex.ToString()
            strLogX = strLogX.Substring(0, System.Math.Min(256, strLogX.Length))
            bfLogging.Write("CDb::Open", "{e}", String.Format("{0}", strLogX))
            Throw
        End Try
        ' Every opened connection gets a fresh command with a 60 second timeout, so text and
        ' parameters set before Open are lost unless the caller keeps the old command, as
        ' CheckNetworkError does.
        Me.m_vSqlCommand = Me.m_vSqlConnection.CreateCommand()
        Me.m_vSqlCommand.CommandTimeout = 60
    End Sub

    ''' <summary>
    ''' Closes the reader and connection but keeps the objects, so Close may be called repeatedly
    ''' and Open can follow it.
    ''' </summary>
    Public Sub Close()
        If (Me.m_vSqlDataReader IsNot Nothing) Then
            Me.m_vSqlDataReader.Close()
        End If
        If (Me.m_vSqlConnection IsNot Nothing) Then
            Me.m_vSqlConnection.Close()
        End If
    End Sub

    ''' <summary>
    ''' nTry counts attempts, so CheckNetworkError allows one reconnect and retry before it lets the
    ''' exception through.
    ''' </summary>
    Public Sub ExecuteNonQuery()
        Dim nTry As Integer
        While True
            Try
                nTry += 1
                Me.m_vSqlCommand.ExecuteNonQuery()

            Catch ex As Exception
                Me.CheckNetworkError(nTry, ex)
                Continue While
            End Try
            Exit While
        End While
    End Sub

    Public Sub CheckNetworkError(ByVal i As Integer, ByVal ex As Exception)
        ' And binds tighter than OrElse, so the exception is rethrown on the second attempt, or
        ' whenever the message names neither a general network error nor the TCP provider.
        ' Example: a first failure with "TCP Provider" in its message gives i = 1, which passes
        ' and reconnects; a second failure gives i = 2 and is thrown.
        If (i >= 2 OrElse ex.Message.IndexOf("General network error") < 0 And ex.Message.IndexOf("TCP Provider") < 0) Then
            Throw ex
        End If
        bfLogging.WriteFmt("CDb::CheckNetworkError", "{e}", "attempt {0}/{1} {2}", i, 2, ex.Message)
        ' Open replaces m_vSqlCommand with a new, empty command. The old one, with its text, type
        ' and parameters, is therefore kept aside, moved to the new pooling-free connection and
        ' put back.
        Dim sqlCommand As SqlCommand = Me.m_vSqlCommand
        Me.Open(m_gstrConn & ";Pooling=false")
        sqlCommand.Connection = Me.m_vSqlCommand.Connection
        Me.m_vSqlCommand = sqlCommand
    End Sub

    Public Function getResultSet(ByVal strSelect As String, ByVal bOpen As Boolean) As ArrayList
        Return Me.getResultSetEx(strSelect, bOpen, False)
    End Function

    ''' <summary>
    ''' Executes the command, keeping the current text when strSelect is empty, and collects each
    ''' row of the first result set as an Object array filled by GetValues.
    ''' </summary>
    Public Function getResultSetEx(ByVal strSelect As String, ByVal bOpen As Boolean, ByVal bNextResult As Boolean) As ArrayList
        Try
            Me.m_nRowsRead = 0
            If (bOpen = True) Then
                Me.Open("")
            End If
            Dim nTry As Integer = 0
            If (strSelect <> "") Then
                Me.m_vSqlCommand.CommandText = strSelect
            End If
            Dim objs As [Object]()
            While True
                Try
                    nTry += 1
                    Me.m_vSqlDataReader = Me.m_vSqlCommand.ExecuteReader()
                    Exit While
                Catch ex As Exception
                    Me.CheckNetworkError(nTry, ex)
                End Try
            End While
            Me.m_vArrayList = New ArrayList()
            ' Column names are reset on each call and filled only when the first row is read.
            Me.m_vArrayListCol = Nothing
            While Me.m_vSqlDataReader.Read()
                Me.m_nRowsRead += 1
                If (Me.m_vArrayListCol Is Nothing) Then
                    Me.m_vArrayListCol = New ArrayList()

                    objs = New [Object](Me.m_vSqlDataReader.FieldCount - 1) {}
                    For i As Integer = 0 To Me.m_vSqlDataReader.FieldCount - 1
                        objs(i) = Me.m_vSqlDataReader.GetName(i)
                    Next

                    Me.m_vArrayListCol.Add(objs)
                End If
                objs = New [Object](Me.m_vSqlDataReader.FieldCount - 1) {}
                Me.m_vSqlDataReader.GetValues(objs)
                Me.m_vArrayList.Add(objs)
            End While
            Dim vArrayList As ArrayList = Me.m_vArrayList
            ' With bNextResult, the remaining result sets are read through and dropped before the
            ' reader closes.
            If (bNextResult = True) Then
                While Me.m_vSqlDataReader.NextResult()
                End While
            End If
            Return vArrayList
        Catch ex As Exception
            Me.m_vArrayList = Nothing
            Throw

        Finally
            ' The reader is closed and cleared even on failure, so the next ExecuteReader on this
            ' connection does not meet an open reader; the connection is closed only when this
            ' call opened it.
            If (Me.m_vSqlDataReader IsNot Nothing) Then
                Me.m_vSqlDataReader.Close()
                Me.m_vSqlDataReader = Nothing
            End If
            If (bOpen = True) Then
                Me.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Works like getResultSetEx but keeps every result set: the returned array holds one ArrayList
    ''' of rows per set, in order, empty sets included. Column names and m_vArrayList are left from
    ''' the last set only.
    ''' </summary>
    Public Function getResultSetofSet(ByVal strSelect As String, ByVal bOpen As Boolean) As ArrayList()
        Try
            Me.m_nRowsRead = 0
            ' Starts as a zero-length array, and ReDim Preserve grows it by one for each set.
            ' Example: two result sets give Count 1 after the first pass and 2 after the second,
            ' and each set is stored at Count - 1.
            getResultSetofSet = New ArrayList(-1) {}
            If (bOpen = True) Then
                Me.Open("")
            End If
            Dim nTry As Integer = 0
            If (strSelect <> "") Then
                Me.m_vSqlCommand.CommandText = strSelect
            End If
            Dim objs As [Object]()
            While True
                Try
                    nTry += 1
                    Me.m_vSqlDataReader = Me.m_vSqlCommand.ExecuteReader()
                    Exit While
                Catch ex As Exception
                    Me.CheckNetworkError(nTry, ex)
                End Try
            End While
            Do
                Me.m_vArrayList = New ArrayList()
                Me.m_vArrayListCol = Nothing
                While Me.m_vSqlDataReader.Read()
                    Me.m_nRowsRead += 1
                    If (Me.m_vArrayListCol Is Nothing) Then
                        Me.m_vArrayListCol = New ArrayList()
                        objs = New [Object](Me.m_vSqlDataReader.FieldCount - 1) {}
                        For i As Integer = 0 To Me.m_vSqlDataReader.FieldCount - 1
                            objs(i) = Me.m_vSqlDataReader.GetName(i)
                        Next
                        Me.m_vArrayListCol.Add(objs)
                    End If
                    objs = New [Object](Me.m_vSqlDataReader.FieldCount - 1) {}
                    Me.m_vSqlDataReader.GetValues(objs)
                    Me.m_vArrayList.Add(objs)
                End While
                ReDim Preserve getResultSetofSet(getResultSetofSet.Count())
                getResultSetofSet.SetValue(Me.m_vArrayList, getResultSetofSet.Count() - 1)
            Loop While Me.m_vSqlDataReader.NextResult()
        Catch ex As Exception
            Me.m_vArrayList = Nothing
            Throw

        Finally
            If (Me.m_vSqlDataReader IsNot Nothing) Then
                Me.m_vSqlDataReader.Close()
                Me.m_vSqlDataReader = Nothing
            End If
            If (bOpen = True) Then
                Me.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' First step of a stored procedure call: it clears old parameters and sets the procedure name,
    ''' and the connection stays open for ParamSqlSet and SpExecE. On failure it closes the
    ''' connection only if it opened it.
    ''' </summary>
    Public Sub spExecB(ByVal strName As String, ByVal bOpen As Boolean)
        Try

            If (bOpen = True) Then
                Me.Open("")
            End If
            Me.m_vSqlCommand.Parameters.Clear()
            Me.m_vSqlCommand.CommandType = CommandType.StoredProcedure
            Me.m_vSqlCommand.CommandText = strName

        Catch ex As Exception
            If (bOpen = True) Then
                Me.Close()
            End If
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Last step: it adds the return value parameter, runs the procedure and returns its integer
    ''' return code. With bRowSet, the rows are read through getResultSet into m_vArrayList.
    ''' </summary>
    Public Function SpExecE(ByVal bRowSet As Boolean, ByVal bOpen As Boolean) As Integer
        Dim nRet As Integer
        Dim nTry As Integer
        Try
            ' Added once before the retry loop, so a retry does not add @RET twice; ParamSqlSet
            ' adds it as input and the next line turns it into the return value.
            Me.ParamSqlSet("@RET", SqlDbType.Int, -1, Nothing, ParameterDirection.Input)
            Me.m_vSqlParameter.Direction = ParameterDirection.ReturnValue
            While True
                Try
                    nTry += 1
                    If (bRowSet = False) Then
                        Me.m_vSqlCommand.ExecuteNonQuery()
                    Else
                        ' Passing "" keeps the CommandText set by spExecB, and False keeps the
                        ' connection open; getResultSet closes its reader, which lets the return
                        ' value be read on the next line.
                        Me.getResultSet("", False)
                    End If
                    nRet = CInt(Me.m_vSqlCommand.Parameters.Item("@RET").Value)
                    Exit While
                Catch ex As Exception
                    Me.CheckNetworkError(nTry, ex)
                End Try
            End While
        Catch ex2 As Exception
            Throw

        Finally
            If (bOpen = True) Then
                Me.Close()
            End If
        End Try
        Return nRet
    End Function

    Public Function SpExec(ByVal strName As String, ByVal fdgSpParamSet As dgSpParamSet) As Integer
        Dim nRet As Integer
        Dim nTry As Integer
        Dim bRetParam As Boolean
        Try

            nRet = 0
            Me.Open("")
            Me.m_vSqlCommand.CommandType = CommandType.StoredProcedure
            Me.m_vSqlCommand.CommandText = strName
            fdgSpParamSet(Me)
            'Return value
            Me.m_vSqlParameter = New SqlParameter("@RET", SqlDbType.Int)
            Me.m_vSqlParameter.Direction = ParameterDirection.ReturnValue

            Me.m_vSqlCommand.Parameters.Add(Me.m_vSqlParameter)
            bRetParam = True
            While True
                Try
                    nTry += 1
                    Me.m_vSqlCommand.ExecuteNonQuery()
                    Exit While
                Catch ex As Exception
                    Me.CheckNetworkError(nTry, ex)
                End Try
            End While
        Finally
            ' @RET is read only once it has been added, so a failure in Open or in the delegate
            ' does not look up a parameter that does not exist.
            If bRetParam Then
                nRet = CInt(Me.m_vSqlCommand.Parameters.Item("@RET").Value)
            End If
            Me.Close()
        End Try
        Return nRet
    End Function

    Public Function spExecB2E(ByVal strName As String, ByVal astr As String(), Optional ByVal bOpen As Boolean = False) As ArrayList
        Dim astrPart As String()
        Dim vSqlDbType As SqlDbType

        Me.spExecB(strName, bOpen)

        ' A value that does not convert closes the connection that spExecB opened.
        Try
            For Each strItem As String In astr
                astrPart = strItem.Split(New [Char]() {"/"c})

                Dim obj As [Object] = DBNull.Value
                Select Case astrPart(1)
                    Case "b"

                        vSqlDbType = SqlDbType.Bit
                        If (astrPart(2) <> "!0") Then
                            obj = CInt(astrPart(2))
                        End If
                    Case "dt"
                        vSqlDbType = SqlDbType.DateTime
                        If (astrPart(2) <> "!0") Then
                            obj = DateTime.Parse(astrPart(2))
                        End If
                    Case "i"
                        vSqlDbType = SqlDbType.Int
                        If (astrPart(2) <> "!0") Then
                            obj = CInt(astrPart(2))
                        End If
                    Case Else
                        ' A VarChar value may itself contain "/", so the parts after the type are
                        ' joined back: "path/s/a/b" splits into four parts and gives @path the
                        ' value "a/b".
                        For i As Integer = 3 To astrPart.Count() - 1
                            astrPart(2) = astrPart(2) + String.Format("/{0}", astrPart(i))
                        Next
                        vSqlDbType = SqlDbType.VarChar
                        If (astrPart(2) <> "!0") Then
                            obj = astrPart(2)
                        End If
                End Select
                Me.ParamSqlSet(String.Format("@{0}", astrPart(0)), vSqlDbType, -1, obj, ParameterDirection.Input)
            Next
        Catch ex As Exception
            If (bOpen = True) Then
                Me.Close()
            End If
            Throw
        End Try
        Me.SpExecE(True, bOpen)
        ' Returns the rows that getResultSet stored during SpExecE.
        Return Me.m_vArrayList
    End Function

    ''' <summary>
    ''' Size is set only when it is not negative, and the value only when it is not Nothing;
    ''' DBNull.Value is not Nothing, so it is stored. The parameter also stays in m_vSqlParameter,
    ''' which SpExecE uses to change its direction.
    ''' </summary>
    Public Sub ParamSqlSet(ByVal strName As String, ByVal vSqlDbType As SqlDbType, Optional ByVal iSize As Integer = -1, Optional ByVal vObjVal As [Object] = Nothing, Optional ByVal vParameterDirection As ParameterDirection = ParameterDirection.Input)

        Me.m_vSqlParameter = New SqlParameter(strName, vSqlDbType)
        If (iSize >= 0) Then
            Me.m_vSqlParameter.Size = iSize
        End If
        If (vObjVal IsNot Nothing) Then
            Me.m_vSqlParameter.Value = vObjVal
        End If
        Me.m_vSqlCommand.Parameters.Add(Me.m_vSqlParameter)
        Me.m_vSqlParameter.Direction = vParameterDirection
    End Sub

    ''' <summary>
    ''' SpExec calls this with the instance whose open command receives the parameters.
    ''' </summary>
    Delegate Sub dgSpParamSet(ByVal vCdb As CDb)
End Class
