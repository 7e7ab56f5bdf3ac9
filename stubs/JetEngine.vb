' Stand-in for the Jet 4.0 database engine and its interfaces (OleDb, ADODB, ADOX and JRO), which
' are Windows COM and can't be had here. The database file is an SQLite file, opened through
' Mono.Data.Sqlite, and the Jet dialect of the SQL is turned into SQLite's before it runs.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace OleDb

    ''' <summary>
    ''' A connection to the file that Data Source names. A missing file is not made.
    ''' </summary>
    Public Class OleDbConnection
        Implements IDisposable

        Private ReadOnly mConnectionString As String
        Friend Sqlite As SqliteConnection

        ''' <summary>
        ''' The string is not checked here and its Provider part is never read, unlike
        ''' System.Data.OleDb, which parses the string in the constructor and throws on a malformed
        ''' one.
        ''' </summary>
        Public Sub New(strConnectionString As String)
            mConnectionString = strConnectionString
        End Sub

        Friend Shared Function DataSource(strConnectionString As String) As String
            Return Regex.Match(strConnectionString, "Data Source\s*=\s*([^;]+)", RegexOptions.IgnoreCase).Groups(1).Value.Trim
        End Function

        Public Sub Open()
            Dim strFile As String = DataSource(mConnectionString)
            ' A missing file raises FileNotFoundException here, whereas the Jet provider raises an
            ' OleDbException.
            If File.Exists(strFile) = False Then
                Throw New FileNotFoundException("Could not find file '" & strFile & "'.", strFile)
            End If
            Sqlite = New SqliteConnection("Data Source=" & strFile)
            Sqlite.Open()
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Dispose()
            Sqlite = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

    End Class

    ''' <summary>
    ''' The values of the ? marks, in the order of the marks.
    ''' </summary>
    Public Class OleDbParameterCollection
        Inherits List(Of Object)

        Public Sub AddWithValue(strName As String, objValue As Object)
            Add(objValue)
        End Sub

    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Private Const DATE_FORMAT As String = "yyyy-MM-dd HH:mm:ss"

        Public Property Connection As OleDbConnection
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Function ExecuteReader() As OleDbDataReader
            Dim objCmd As SqliteCommand = Prepare()
            Return New OleDbDataReader(objCmd, objCmd.ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using objCmd As SqliteCommand = Prepare()
                Return objCmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' Dispose does nothing in this stub, unlike System.Data.OleDb.OleDbCommand, which releases
        ''' the command's resources.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>
        ''' Turns the Jet SQL into SQLite's: ? marks and #date# literals become parameters (dates
        ''' as yyyy-MM-dd HH:mm:ss text, which compares and sorts in time order), DELETE * FROM
        ''' loses its *, Format$(x,'yyyy/mm/dd-hh') becomes strftime, and TRANSFORM becomes a
        ''' grouped SELECT with one field for each value of the PIVOT expression.
        ''' </summary>
        Private Function Prepare() As SqliteCommand

            Dim objCmd As New SqliteCommand(Connection.Sqlite)
            Dim intMark As Integer = 0
            Dim strSQL As String = Regex.Replace(CommandText, "'[^']*'|#[^#]*#|\?",
                Function(m As Match) As String
                    If m.Value.StartsWith("'") Then Return m.Value
                    Dim strName As String = "@p" & objCmd.Parameters.Count.ToString
                    If m.Value = "?" Then
                        objCmd.Parameters.AddWithValue(strName, Parameters(intMark))
                        intMark += 1
                    Else
                        objCmd.Parameters.AddWithValue(strName, DateTime.Parse(m.Value.Trim("#"c)).ToString(DATE_FORMAT))
                    End If
                    Return strName
                End Function)

            strSQL = Regex.Replace(strSQL, "\bDELETE\s+\*\s+FROM\b", "DELETE FROM", RegexOptions.IgnoreCase)
            strSQL = Regex.Replace(strSQL, "\bFormat\$?\(([^,()]+),\s*'([^']*)'\)",
                Function(m As Match) "strftime('" & m.Groups(2).Value.Replace("yyyy", "%Y").Replace("mm", "%m") _
                                                  .Replace("dd", "%d").Replace("hh", "%H") & "', " & m.Groups(1).Value & ")",
                RegexOptions.IgnoreCase)

            Dim objTransform As Match = Regex.Match(strSQL,
                "^\s*TRANSFORM\s+(\w+)\((.*?)\)\s+AS\s+\S+\s+SELECT\s+(.*?)\s+(FROM\s.*?)\s+(GROUP\s+BY\s.*?)\s+PIVOT\s+(.+?)\s*$",
                RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If objTransform.Success Then
                Dim strPivot As String = objTransform.Groups(6).Value
                Dim lstValue As New List(Of Object)
                objCmd.CommandText = "SELECT DISTINCT " & strPivot & " " & objTransform.Groups(4).Value & " ORDER BY 1"
                Using objReader As SqliteDataReader = objCmd.ExecuteReader()
                    While objReader.Read()
                        If objReader.IsDBNull(0) = False Then lstValue.Add(objReader(0))
                    End While
                End Using
                strSQL = "SELECT " & objTransform.Groups(3).Value
                For i As Integer = 0 To lstValue.Count - 1
                    objCmd.Parameters.AddWithValue("@v" & i.ToString, lstValue(i))
                    strSQL &= ", " & objTransform.Groups(1).Value & "(CASE WHEN " & strPivot & " = @v" & i.ToString _
                            & " THEN " & objTransform.Groups(2).Value & " END) AS """ _
                            & Convert.ToString(lstValue(i)).Replace("""", """""") & """"
                Next
                strSQL &= " " & objTransform.Groups(4).Value & " " & objTransform.Groups(5).Value
            End If

            objCmd.CommandText = strSQL
            Return objCmd

        End Function

    End Class

    Public Class OleDbDataReader

        Private ReadOnly mCmd As SqliteCommand
        Private ReadOnly mReader As SqliteDataReader

        Friend Sub New(objCmd As SqliteCommand, objReader As SqliteDataReader)
            mCmd = objCmd
            mReader = objReader
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return mReader.HasRows
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return mReader.FieldCount
            End Get
        End Property

        Default Public ReadOnly Property Item(strName As String) As Object
            Get
                Return mReader(strName)
            End Get
        End Property

        Default Public ReadOnly Property Item(intIndex As Integer) As Object
            Get
                Return mReader(intIndex)
            End Get
        End Property

        Public Function GetName(intIndex As Integer) As String
            Return mReader.GetName(intIndex)
        End Function

        Public Function Read() As Boolean
            Return mReader.Read()
        End Function

        Public Sub Close()
            mReader.Dispose()
            mCmd.Dispose()
        End Sub

    End Class

End Namespace

Namespace ADODB

    Public Class Connection

        Friend Jet As OleDb.OleDbConnection

        Public Sub Open(strConnectionString As String)
            Jet = New OleDb.OleDbConnection(strConnectionString)
            Jet.Open()
        End Sub

        Public Sub Close()
            Jet.Close()
        End Sub

    End Class

End Namespace

Namespace ADOX

    ''' <summary>
    ''' These members take the default values 0 to 3, not the ADOX numbers (adInteger is 3 and
    ''' adVarWChar is 202), so a stored type number does not carry over.
    ''' </summary>
    Public Enum DataTypeEnum
        adVarWChar
        adInteger
        adDouble
        adDate
    End Enum

    Public Enum KeyTypeEnum
        adKeyPrimary
    End Enum

    Public Class Catalog

        Public Property ActiveConnection As ADODB.Connection

        Public ReadOnly Property Tables As Tables
            Get
                Return New Tables(ActiveConnection)
            End Get
        End Property

    End Class

    Public Class Tables

        Private ReadOnly mConn As ADODB.Connection

        Friend Sub New(objConn As ADODB.Connection)
            mConn = objConn
        End Sub

        ''' <summary>
        ''' The table of that name; throws where the database has none.
        ''' </summary>
        Default Public ReadOnly Property Item(strName As String) As Table
            Get
                Using objCmd As New OleDb.OleDbCommand With {
                        .Connection = mConn.Jet,
                        .CommandText = "SELECT name FROM sqlite_master WHERE type = 'table' AND name = ?"}
                    objCmd.Parameters.AddWithValue("@name", strName)
                    Dim objReader As OleDb.OleDbDataReader = objCmd.ExecuteReader()
                    Dim bolFind As Boolean = objReader.HasRows
                    objReader.Close()
                    If bolFind = False Then
                        Throw New ArgumentException("Item cannot be found in the collection: " & strName)
                    End If
                End Using
                ' The returned Table holds only its name, with empty Columns and Keys, whereas
                ' ADOX fills them from the database.
                Return New Table With {.Name = strName}
            End Get
        End Property

        ''' <summary>
        ''' Creates the table with its columns and primary key.
        ''' </summary>
        Public Sub Append(objTable As Table)

            Dim lstDef As New List(Of String)
            For Each objColumn As Column In objTable.Columns
                Select Case objColumn.Type
                    Case DataTypeEnum.adVarWChar
                        lstDef.Add("[" & objColumn.Name & "] VARCHAR(" & objColumn.DefinedSize.ToString & ")")
                    Case DataTypeEnum.adInteger
                        lstDef.Add("[" & objColumn.Name & "] INTEGER")
                    Case DataTypeEnum.adDouble
                        lstDef.Add("[" & objColumn.Name & "] DOUBLE")
                    Case DataTypeEnum.adDate
                        lstDef.Add("[" & objColumn.Name & "] DATETIME")
                End Select
            Next
            For Each objKey As Key In objTable.Keys
                lstDef.Add("PRIMARY KEY (" & String.Join(", ", objKey.Columns.Select(Function(c) "[" & c.Name & "]")) & ")")
            Next

            Using objCmd As New OleDb.OleDbCommand With {
                    .Connection = mConn.Jet,
                    .CommandText = "CREATE TABLE [" & objTable.Name & "] (" & String.Join(", ", lstDef) & ")"}
                objCmd.ExecuteNonQuery()
            End Using

        End Sub

    End Class

    Public Class Table
        Public Property Name As String
        Public ReadOnly Property Columns As New Columns
        Public ReadOnly Property Keys As New Keys
    End Class

    Public Class Column
        Public Property Name As String
        Public Property Type As DataTypeEnum
        Public Property DefinedSize As Integer
    End Class

    Public Class Columns
        Inherits List(Of Column)

        Public Sub Append(strName As String, enmType As DataTypeEnum, Optional intSize As Integer = 0)
            Add(New Column With {.Name = strName, .Type = enmType, .DefinedSize = intSize})
        End Sub

    End Class

    Public Class Key
        Public Property Name As String
        Public ReadOnly Property Columns As New Columns
    End Class

    ''' <summary>
    ''' The primary keys, the one type of key there is here.
    ''' </summary>
    Public Class Keys
        Inherits List(Of Key)

        ''' <summary>
        ''' enmType is ignored and every appended key becomes a primary key in Append, while ADOX
        ''' Keys.Append honours the key type it is given.
        ''' </summary>
        Public Sub Append(objKey As Key, enmType As KeyTypeEnum)
            Add(objKey)
        End Sub

    End Class

End Namespace

Namespace JRO

    <Runtime.InteropServices.ProgId("JRO.JetEngine")>
    Public Class JetEngine

        ''' <summary>
        ''' Writes a compacted copy of the source database to the destination, which must not
        ''' exist yet. Both are connection strings.
        ''' </summary>
        Public Sub CompactDatabase(strSourceConnection As String, strDestConnection As String)

            Dim strDest As String = OleDb.OleDbConnection.DataSource(strDestConnection)
            If File.Exists(strDest) = True Then
                Throw New IOException("Database '" & strDest & "' already exists.")
            End If
            Using objConn As New OleDb.OleDbConnection(strSourceConnection),
                  objCmd As New OleDb.OleDbCommand With {.Connection = objConn, .CommandText = "VACUUM INTO ?"}
                objConn.Open()
                objCmd.Parameters.AddWithValue("@file", strDest)
                objCmd.ExecuteNonQuery()
            End Using

        End Sub

    End Class

End Namespace
