' Reads and writes the Predefinisano key/value table in settings.db, which sits in the
' application's directory. Each method opens its own connection to that file and closes it before
' returning, so no connection is shared between calls. UpdateHCP runs a one-time reset of the
' Files_FilePath row and uses its Opis column as a done flag. GetPredefinisano returns every row.
' UpdatePredefinisano writes one key, but only once LigtPath from WinLPFR.Main is non-empty.
Imports WinLPFR.Main

Public Class settingsSQLLManipulation

    ''' <summary>
    ''' No path assigns the function's result, so every call returns the Integer default of 0.
    ''' Callers see only the side effect on the Files_FilePath row.
    ''' </summary>
    Function UpdateHCP() As Integer
        Dim dt As New DataSet

        Dim SQLConn As New SQLite.SQLiteConnection("Data Source = " & My.Application.Info.DirectoryPath & "/settings.db")
        Try
            SQLConn.Open()

            If SQLConn.State = ConnectionState.Open Then
                Dim sqlcmd As New SQLite.SQLiteCommand
                With sqlcmd
                    .Connection = SQLConn
                    .CommandType = CommandType.Text
                    .CommandText = "Select Opis,Value from Predefinisano where Key='Files_FilePath'"
                End With
                Dim sqlDA As New SQLite.SQLiteDataAdapter(sqlcmd)
                ' The DataSet starts empty, so the table that Fill creates here is Tables(0),
                ' which the checks below read.
                sqlDA.Fill(dt, "StrucneSpreme")
                sqlDA.Dispose()
                sqlcmd.Dispose()
                SQLConn.Close()
            End If
        Catch ex As Exception
            Throw
        End Try

        ' Opis = '1' marks the Files_FilePath row as already migrated, so the reset runs at most
        ' once. A failed open or select is thrown on above. This line expects the select to have
        ' returned that row.
        If dt.Tables(0).Rows(0).Item(0).ToString() = "1" Then
            Exit Function
        End If

        ' Item(1) is the Value column. It is trimmed before the compare, so " C:\HCP\FROM_FP "
        ' also matches and gets cleared.
        If dt.Tables(0).Rows(0).Item(1).ToString().Trim() = "C:\HCP\FROM_FP" Then
            SQLConn = New SQLite.SQLiteConnection("Data Source = " & My.Application.Info.DirectoryPath & "/settings.db")
            Try
                SQLConn.Open()

                If SQLConn.State = ConnectionState.Open Then
                    Dim sqlcmd As New SQLite.SQLiteCommand
                    With sqlcmd
                        .Connection = SQLConn
                        .CommandType = CommandType.Text
                        .CommandText = "Update Predefinisano Set Value='',Opis='1' where Key='Files_FilePath'"
                    End With
                    Dim sqlDA As New SQLite.SQLiteDataAdapter(sqlcmd)
                    ' Fill runs the UPDATE. That statement returns no result rows, and nothing
                    ' after this point reads dt.
                    sqlDA.Fill(dt, "StrucneSpreme")
                    sqlDA.Dispose()
                    sqlcmd.Dispose()
                    SQLConn.Close()
                End If
            Catch ex As Exception
            End Try
        Else
            ' Any other stored path is kept, and only the done flag is set.
            SQLConn = New SQLite.SQLiteConnection("Data Source = " & My.Application.Info.DirectoryPath & "/settings.db")
            Try
                SQLConn.Open()

                If SQLConn.State = ConnectionState.Open Then
                    Dim sqlcmd As New SQLite.SQLiteCommand
                    With sqlcmd
                        .Connection = SQLConn
                        .CommandType = CommandType.Text
                        .CommandText = "Update Predefinisano Set Opis='1' where Key='Files_FilePath'"
                    End With
                    Dim sqlDA As New SQLite.SQLiteDataAdapter(sqlcmd)
                    sqlDA.Fill(dt, "StrucneSpreme")
                    sqlDA.Dispose()
                    sqlcmd.Dispose()
                    SQLConn.Close()
                End If
            Catch ex As Exception
            End Try
        End If

    End Function

    ''' <summary>
    ''' Returns every column and row of Predefinisano in one DataTable.
    ''' </summary>
    Function GetPredefinisano() As DataTable
        Dim dt As New DataSet

        Dim SQLConn As New SQLite.SQLiteConnection("Data Source = " & My.Application.Info.DirectoryPath & "/settings.db")
        Try
            SQLConn.Open()

            If SQLConn.State = ConnectionState.Open Then
                Dim sqlcmd As New SQLite.SQLiteCommand
                With sqlcmd
                    .Connection = SQLConn
                    .CommandType = CommandType.Text
                    .CommandText = "Select * from Predefinisano"
                End With
                Dim sqlDA As New SQLite.SQLiteDataAdapter(sqlcmd)
                sqlDA.Fill(dt, "StrucneSpreme")
                sqlDA.Dispose()
                sqlcmd.Dispose()
                SQLConn.Close()
            End If
        Catch ex As Exception
            Throw
        End Try
        ' A failed open or query is thrown on above, so Tables(0) is there.
        Return dt.Tables(0)

    End Function
    ''' <summary>
    ''' sCommand is the Key to write. The result is the changes() count: 1 after a successful write,
    ''' and 0 if LigtPath is empty or an exception occurs.
    ''' </summary>
    Public Function UpdatePredefinisano(ByVal sCommand As String, ByVal sVal As String, Optional sOpis As String = "") As Integer
        Dim iRet As Integer = 0
        Try
            ' With LigtPath empty, the function leaves before the database is opened and returns
            ' 0.
            If LigtPath = "" Then
                Exit Function
            End If

            Dim SQLConn As New SQLite.SQLiteConnection("Data Source = " & My.Application.Info.DirectoryPath & "/settings.db")
            SQLConn.Open()
            Dim dt As New DataSet
            If SQLConn.State = ConnectionState.Open Then
                Dim sqlcmd As New SQLite.SQLiteCommand
                With sqlcmd
                    .Connection = SQLConn
                    .CommandType = CommandType.Text
                    ' If Key is unique, REPLACE deletes the old row and inserts a new one. An empty
                    ' sOpis keeps the existing Opis, including the migration flag. changes() returns
                    ' 1 after either the insert or the replace.
                    .CommandText = "INSERT OR REPLACE into Predefinisano(Key,Value,Opis) values(@key,@value,COALESCE(NULLIF(@opis,''),(SELECT Opis FROM Predefinisano WHERE Key=@key)));SELECT changes();"
                    ' Key, value and description are bound as parameters rather than joined into
                    ' the SQL text.
                    .Parameters.AddWithValue("@key", sCommand)
                    .Parameters.AddWithValue("@value", sVal)
                    .Parameters.AddWithValue("@opis", sOpis)
                End With
                ' CInt turns the changes() result into the method's return value.
                iRet = CInt(sqlcmd.ExecuteScalar)
                sqlcmd.Dispose()
                SQLConn.Close()
            End If
        Catch ex As Exception
            ' Any failure to open the file or run the statement ends here, and iRet stays 0.
            MsgBox("2")
        End Try
        Return iRet

    End Function

End Class
