Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text
Imports System.Collections
Imports DLL_Error_Log
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Web
Imports System.IO
Imports System.Threading
Imports System.Math

''' <summary>
''' Wraps one SQL Server connection whose connection string is chosen from an XML config file, and
''' keeps the adapter, DataSet and DataView of the last query plus a shared command and transaction,
''' so callers can read data, run statements inside or outside a transaction, and issue numbered
''' keys from the key_setting table.
''' </summary>
Public Class clsAzure
    Private EL As New DLL_Error_Log.clsErrorLog

    ' Get working path
    Private sWorkingPath As String = Replace(Assembly.GetExecutingAssembly.Location, "Lib" & Path.DirectorySeparatorChar, "")
    ' The config file is placed in the working folder
    Private sConfigFile As String = sWorkingPath.Substring(0, sWorkingPath.LastIndexOf(Path.DirectorySeparatorChar)) + Path.DirectorySeparatorChar + "Config"

    Private sConnStr As String = "Server=azure-db.example;Database=tcmaDataUpload;Trusted_Connection=true;Encrypt=True; User ID=<USER_ID>;Password=<PASSWORD>;"
    ''' <summary>
    ''' Holds the "Type" value read by generateConnection; only "0" and "1" lead to a connection.
    ''' </summary>
    Private sDBType As String = ""
    ''' <summary>
    ''' Holds the "Location" value read by generateConnection, which refuses to connect when that
    ''' row is absent.
    ''' </summary>
    Private sLocationID As String = ""
    Private conn As SqlConnection
    Private da As SqlDataAdapter
    Private ds As DataSet
    Private dt As DataTable
    Private dv As DataView
    ''' <summary>
    ''' A non-Nothing gCommand is how the class marks a running transaction: bExNonQuery sends
    ''' statements through it, and the commit and rollback methods reset it to Nothing.
    ''' </summary>
    Private gCommand As SqlCommand ' Use for transaction
    Private gTransaction As SqlTransaction ' Use for transaction
    ''' <summary>
    ''' Set by beginTransaction only when a non-empty name is passed, so an earlier value survives
    ''' later calls made without one.
    ''' </summary>
    Private sStaff As String = ""

    ''' <summary>
    ''' The 32-byte key is built from the 16-byte MD5 hash of the ASCII pass, copied to bytes 0–15
    ''' and again to bytes 15–30, so byte 15 ends as hash byte 0 and byte 31 stays zero. With ECB
    ''' and the default padding, a 3-byte input such as "abc" fills one 16-byte block and gives 24
    ''' Base64 characters. Any exception returns an empty string.
    ''' </summary>
    Public Overloads Function AES_Encrypt(ByVal input As String, ByVal pass As String) As String
        Dim AES As New System.Security.Cryptography.RijndaelManaged
        Dim Hash_AES As New System.Security.Cryptography.MD5CryptoServiceProvider

        Try
            Dim hash(31) As Byte
            Dim temp As Byte() = Hash_AES.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(pass))
            Array.Copy(temp, 0, hash, 0, 16)
            Array.Copy(temp, 0, hash, 15, 16)
            AES.Key = hash
            AES.Mode = Security.Cryptography.CipherMode.ECB
            Dim AESEncrypter As System.Security.Cryptography.ICryptoTransform = AES.CreateEncryptor

            Dim Buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(input)
            Return Convert.ToBase64String(AESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Decrypting needs the same pass, because the key is derived exactly as in AES_Encrypt.
    ''' Invalid Base64, a padding mismatch or any other exception returns an empty string rather
    ''' than throwing.
    ''' </summary>
    Public Overloads Function AES_Decrypt(ByVal input As String, ByVal pass As String) As String
        Dim AES As New System.Security.Cryptography.RijndaelManaged
        Dim Hash_AES As New System.Security.Cryptography.MD5CryptoServiceProvider

        Try
            Dim hash(31) As Byte
            Dim temp As Byte() = Hash_AES.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(pass))
            Array.Copy(temp, 0, hash, 0, 16)
            Array.Copy(temp, 0, hash, 15, 16)
            AES.Key = hash
            AES.Mode = Security.Cryptography.CipherMode.ECB
            Dim AESDecrypter As System.Security.Cryptography.ICryptoTransform = AES.CreateDecryptor
            Dim Buffer As Byte() = Convert.FromBase64String(input)
            Return System.Text.UTF8Encoding.UTF8.GetString(AESDecrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Property ConnStr() As String
        Get
            Return sConnStr
        End Get
        Set(ByVal Value As String)
            sConnStr = Value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            ' The first read builds the connection from the config file. The connection it returns
            ' is closed, because generateConnection closes it in its Finally block.
            If conn Is Nothing Then
                If generateConnection() Then
                    Return conn
                Else
                    Return Nothing
                End If
            Else
                Return conn
            End If
        End Get
        Set(ByVal Value As SqlConnection)
            conn = Value
        End Set
    End Property

    Public Property DataView() As DataView
        Get
            Return dv
        End Get
        Set(ByVal Value As DataView)
            dv = Value
        End Set
    End Property

    Public Property DataTable() As DataTable
        Get
            ' Reads the first table of the field ds, so it throws if no query has filled ds yet.
            Return ds.Tables(0)
        End Get
        Set(ByVal Value As DataTable)
            dt = Value
        End Set

    End Property

    Public Property DataAdapter() As SqlDataAdapter
        Get
            Return da
        End Get
        Set(ByVal Value As SqlDataAdapter)
            da = Value
        End Set
    End Property

    Public Property DataSet() As DataSet
        Get
            Return ds
        End Get
        Set(ByVal Value As DataSet)
            ds = Value
        End Set
    End Property

    Public Property Transaction() As SqlTransaction
        Get
            Return gTransaction
        End Get
        Set(ByVal Value As SqlTransaction)
            gTransaction = Value
        End Set
    End Property

    ' Constructor
    Public Sub New()
        ' Only sets the connection string; no connection exists until Connection, bTestAzureConn
        ' or openConnection builds one from the config file.
        sConnStr = "Server=azure-db.example;Database=tcmaDataUpload;Trusted_Connection=true;Encrypt=True; User ID=<USER_ID>;Password=<PASSWORD>;Connection Timeout=5;"
    End Sub

    ''' <summary>
    ''' Builds the connection from the config file, then runs SQL into da, ds and dv. Any failure is
    ''' swallowed, leaving those fields unset.
    ''' </summary>
    Public Sub New(ByVal SQL As String)
        Try
            If Not generateConnection() Then
                Exit Sub
            End If

            setClsDB(SQL, conn)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub Dispose()
        Try
            ' Disposes the connection before calling Finalize; exceptions from either are ignored.
            If conn IsNot Nothing Then conn.Dispose()
            Me.Finalize()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The config file is "Config" in the folder of the executing assembly, with any "Lib" folder
    ''' segment removed from the path. For example, C:\App\Lib\x.dll leads to C:\App\Config. The
    ''' file holds a "setting" table of name/value rows. A missing file, table or Location row, an
    ''' unknown Type, or a failed test open all return False. Reaching the end of the With block
    ''' without a Return also yields False, the Boolean default.
    ''' </summary>
    Private Function generateConnection() As Boolean

        ' This local ds shadows the class field, so reading the config never disturbs the DataSet
        ' of the last query.
        Dim ds As New DataSet
        Dim Row() As DataRow = Nothing
        Dim sDBTypeIndex As String = ""
        Dim newRow As DataRow = Nothing
        Try
            ' If no configuration file...
            If Not System.IO.File.Exists(sConfigFile) Then
                Return False
            End If

            ds.ReadXml(sConfigFile)

            ' If data set has no table...
            If ds.Tables.Count = 0 Then
                Return False
            End If

            ' If the file has no "setting" table, this is Nothing, and the resulting exception is
            ' caught as False.
            With ds.Tables("setting")
                ' ------------------------------------------------------- Get DB type
                Row = .Select("name = 'Type'")
                ' A missing Type row is added with value "0" and saved back to the file, so later
                ' runs read it as the first case.
                If Row.Length = 0 Then

                    sDBTypeIndex = "0"

                    newRow = .NewRow()
                    newRow("name") = "Type"
                    newRow("value") = sDBTypeIndex
                    .Rows.Add(newRow)

                    ds.WriteXml(sConfigFile)
                Else
                    sDBTypeIndex = Row(0).Item("value").ToString.Trim
                End If
                sDBType = sDBTypeIndex

                Row = .Select("name = 'Location'")
                If Row.Length = 0 Then
                    Return False
                End If
                sLocationID = Row(0).Item("value").ToString

                Select Case sDBTypeIndex
                    Case "0"
                        ' If SQL Server...
                        sConnStr = "Server=azure-db.example;Database=TCMADataUpload;User ID=<USER_ID>;Password=<PASSWORD>;Trusted_Connection=False;Encrypt=True;Connection Timeout=5;"
                        ' Each case replaces conn and proves it by opening and closing it once; a
                        ' failed open is turned into an exception so that the Catch block returns
                        ' False.
                        conn = New SqlConnection(sConnStr)

                        If Not bTestConnection() Then
                            Throw New Exception
                        End If

                        Return True
                    Case "1"
                        sConnStr = "Server=azure-db.example;Database=tcmaDataUpload;Encrypt=True; User ID=<USER_ID>;Password=<PASSWORD>;Connection Timeout=5;"
                        conn = New SqlConnection(sConnStr)

                        If Not bTestConnection() Then
                            Throw New Exception
                        End If

                        Return True
                End Select
            End With
        Catch ex As Exception
            Return False
        Finally
            ' Runs on every path, so even a successful call leaves conn closed; later callers must
            ' open it themselves.
            ds.Dispose()

            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try

    End Function


    Public Function bTestAzureConn() As Boolean
        ' Rebuilds conn from the config file on every call, replacing any existing connection
        ' object.
        Return generateConnection()
    End Function

    ''' <summary>
    ''' Opens this instance's own conn via openConnection but fills from pConn. Fill opens pConn if
    ''' it is closed and then closes it again. The result goes into a table named "ds", which dv
    ''' then views. Only conn is closed afterwards; pConn stays with its owner.
    ''' </summary>
    Function setClsDB(ByVal SQL As String, ByVal pConn As SqlConnection) As Boolean
        Try
            If Not openConnection() Then
                Throw New Exception
            End If

            da = New SqlDataAdapter(SQL, pConn)

            ds = New DataSet
            da.Fill(ds, "ds")

            dv = New DataView(ds.Tables("ds"))

            Return True
        Catch ex As Exception
            Return False
        Finally
            If conn IsNot Nothing Then conn.Close()
        End Try
    End Function

    Public Sub updateDataSet()
        ' Reruns the adapter's SELECT into the same table, so setClsDB must have succeeded first.
        ds.Clear()
        da.Fill(ds, "ds")
    End Sub

    Private Function bTestConnection() As Boolean
        Try
            ' The result only tells whether an open succeeded; the Finally block closes conn again
            ' either way, and conn must already be assigned.
            If conn.State = ConnectionState.Closed Then
                conn.Open()
            End If

            Return True
        Catch ex As Exception
            Return False
        Finally
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds conn from the config file when there is none yet, then leaves the connection open on
    ''' success. Callers close it when they are done.
    ''' </summary>
    Private Function openConnection() As Boolean
        Try

            ' If no connection yet...
            If conn Is Nothing Then
                If generateConnection() Then
                    If conn.State = ConnectionState.Closed Then
                        conn.Open()
                    End If
                Else
                    Throw New Exception
                End If
            Else
                If conn.State = ConnectionState.Closed Then
                    conn.Open()
                End If
            End If

            Return True
        Catch ex As Exception

            Return False
        End Try
    End Function

    Public Sub beginTransaction(Optional ByVal pbLog As Boolean = True, Optional ByVal psStaff As String = "")
        Try

            If Not openConnection() Then
                Throw New Exception
            End If

            gCommand = New SqlCommand()
            ' A timeout of 0 lets statements run without a time limit.
            gCommand.CommandTimeout = 0
            gCommand.Connection = conn

            ' The transaction stays open on conn across calls until bCommitTransaction or
            ' bRollBackTransaction ends it.
            gTransaction = conn.BeginTransaction()
            gCommand.Transaction = gTransaction

            If psStaff <> "" Then
                sStaff = psStaff
            End If

        Catch ex As Exception
            ' A failure only closes the connection; no error reaches the caller.
            If conn IsNot Nothing Then conn.Close()
        End Try
    End Sub

    ' For successful cases
    Public Function bCommitTransaction(Optional ByVal pbLog As Boolean = True) As Boolean
        Try

            ' If no transaction is running...
            If gCommand Is Nothing Then
                Return False
            End If

            gTransaction.Commit()

            Return True
        Catch ex As Exception
            ' A failed commit is rolled back. Either way, the Finally block clears gCommand and
            ' closes the connection, which ends the transaction state.
            gTransaction.Rollback()

            Return False
        Finally
            gCommand = Nothing

            If conn IsNot Nothing Then conn.Close()
        End Try
    End Function

    ' For failed cases
    Public Function bRollBackTransaction() As Boolean
        Try

            ' If no transaction is running...
            If gCommand Is Nothing Then
                ' A second rollback call returns False, because the first one cleared gCommand.
                Return False
            End If

            gTransaction.Rollback()

            Return True
        Catch ex As Exception
            gTransaction.Rollback()

            Return False
        Finally
            gCommand = Nothing

            If conn IsNot Nothing Then conn.Close()
        End Try
    End Function

    ' Generic query (INSERT, UPDATE, DELETE)
    Public Function bExNonQuery(ByVal SQL As String, Optional ByVal pbLog As Boolean = True, Optional ByVal psPatID As String = "") As Boolean
        ' Outside a transaction, each call opens, runs and closes its own command. Inside one, it
        ' reuses gCommand and leaves the connection open. Every path returns False on failure.
        Try
            ' If no transaction...
            If gCommand Is Nothing Then
                If Not openConnection() Then
                    Throw New Exception
                End If

                Using command As New SqlCommand(SQL, conn)

                    command.CommandTimeout = 0
                    command.ExecuteNonQuery()

                    conn.Close()

                    Return True
                End Using
            Else

                gCommand.CommandTimeout = 0
                gCommand.CommandText = SQL
                gCommand.ExecuteNonQuery()

                Return True
            End If
        Catch ex As Exception

            If gCommand Is Nothing Then
                If conn IsNot Nothing Then conn.Close()

                Return False
            Else
                ' A failure inside a transaction rolls back every statement in it and ends it, so
                ' a later bCommitTransaction returns False.
                gTransaction.Rollback()

                gCommand = Nothing

                conn.Close()

                Return False
            End If

        End Try
    End Function

    ' Generic query
    Public Function sExReader(ByVal SQL As String, ByVal pCol As String) As String
        Dim sData As String = ""
        Dim reader As SqlDataReader = Nothing

        Try
            If Not openConnection() Then
                Throw New Exception
            End If

            Using command As New SqlCommand(SQL, conn)

                reader = command.ExecuteReader()

                If reader.HasRows Then
                    reader.Read()

                    If Not reader.IsDBNull(reader.GetOrdinal(pCol)) Then
                        sData = reader(pCol)
                        reader.Close()
                    Else
                        sData = ""
                    End If

                End If
            End Using

            Return sData
        Catch ex As Exception

            Return ""
        Finally
            ' Closing the connection here also ends any reader left open above.
            If conn IsNot Nothing Then conn.Close()
        End Try
    End Function

    ' Open new instance of connection
    Private Function connOpenNewConnection() As SqlConnection
        Dim tmpConn As New SqlConnection(sConnStr)

        Try
            If tmpConn.State = ConnectionState.Closed Then
                tmpConn.Open()
            End If
            Return tmpConn
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the next key without advancing the counter; bIncreasePrimaryKey advances it. Without
    ''' a date format, the key is the header plus key_next_no padded with zeros to key_zero digits:
    ''' header "P", next number 42 and zero 6 give "P000042". With a date format, the current time
    ''' is formatted after the header. If no row in the mapped table yet starts with that prefix,
    ''' the counter is reset to 1 and the key ends with a padded 1.
    ''' </summary>
    Public Function sGetPrimaryKey(ByVal psKeyName As String, Optional ByVal psPatID As String = "") As String
        Dim tmpConn As SqlConnection = Nothing
        ' A second instance holds the settings query, so this instance's DataSet and DataView stay
        ' as they were.
        Dim clsAzure As New clsAzure
        Dim SQL As String = ""
        Dim sPrimaryKey As String = ""
        Dim sTable As String = ""
        Dim sData As String = ""
        Try
            ' Open connection
            tmpConn = connOpenNewConnection()
            If tmpConn Is Nothing Then Return ""

            ' Get settings
            SQL = "SELECT * FROM key_setting WHERE key_name = '" & Replace(psKeyName, "'", "''") & "'"
            clsAzure.setClsDB(SQL, tmpConn)


            ' If no settings...
            If clsAzure.dv.Count = 0 Then
                Return ""
            End If

            With clsAzure.dv(0)
                ' Get header and zero
                If .Item("key_dt_format").ToString.Trim = "" Then
                    sPrimaryKey = sPrimaryKey & .Item("key_header").ToString.Trim
                    ' key_zero is the total width of the padding; a number already that long or
                    ' longer is left unchanged.
                    sPrimaryKey = sPrimaryKey & (.Item("key_next_no").ToString.Trim.PadLeft(.Item("key_zero"), "0"))
                Else
                    sPrimaryKey = sPrimaryKey & .Item("key_header").ToString.Trim
                    ' Get datetime
                    sPrimaryKey = sPrimaryKey & (Now.ToString(.Item("key_dt_format").ToString.Trim()))
                    ' A key name not listed here leaves sTable empty; the prefix query then fails,
                    ' sExReader returns "", and the reset branch runs.
                    Select Case psKeyName
                        Case "pat_id"
                            sTable = "patient"
                        Case "reg_id"
                            sTable = "registration"
                        Case "consult_id"
                            sTable = "consultation"
                        Case "pay_id"
                            sTable = "payment"
                        Case "po_id"
                            sTable = "purchase_order"
                        Case "stkIn_id"
                            sTable = "stock_in"
                        Case "stkTake_id"
                            sTable = "stock_take"
                        Case "stkAdj_id"
                            sTable = "stock_adjust"
                        Case "stkShift_id"
                            sTable = "stock_shift"
                    End Select
                    SQL = "SELECT " & psKeyName & " AS key_col FROM " & sTable & " WHERE " & psKeyName & " LIKE '" & sPrimaryKey & "%'"
                    ' Any single existing key with this prefix shows the prefix is already in use,
                    ' so the stored counter is kept.
                    sData = clsAzure.sExReader(SQL, "key_col")

                    ' For safety, if key_next_no not found, create this primary key at key_setting and insert the record into table
                    If sData = "" Then
                        SQL = "UPDATE key_setting SET key_next_no = 1 WHERE key_name = '" & Replace(psKeyName, "'", "''") & "'"
                        ' This runs on this instance, so the reset joins its transaction when one
                        ' is running.
                        If Not bExNonQuery(SQL, , psPatID) Then
                            Return ""
                        Else
                            sPrimaryKey = sPrimaryKey & ("1".PadLeft(.Item("key_zero"), "0"))
                        End If
                    Else
                        sPrimaryKey = sPrimaryKey & (.Item("key_next_no").ToString.Trim.PadLeft(.Item("key_zero"), "0"))
                    End If
                End If
            End With
            Return sPrimaryKey
        Catch ex As Exception
            Return ""
        Finally
            If tmpConn IsNot Nothing Then
                tmpConn.Close()
                tmpConn.Dispose()
            End If
        End Try
    End Function

    Public Function bIncreasePrimaryKey(ByVal psKeyName As String, Optional ByVal psPatID As String = "") As Boolean
        Dim SQL As String = ""
        Try
            SQL = "UPDATE key_setting SET key_next_no = key_next_no + 1 WHERE key_name = '" & Replace(psKeyName, "'", "''") & "'"
            ' Adds 1 to the stored counter through bExNonQuery, so it takes part in a running
            ' transaction and is undone if that transaction is rolled back.
            Return bExNonQuery(SQL, , psPatID)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False only when the count read back is "0". A failed connection or query returns
    ''' True, so callers treat True as "taken or unknown".
    ''' </summary>
    Public Function bHasPrimaryKey(ByVal psTable As String, ByVal psKeyName As String, ByVal psPK As String) As Boolean
        Dim tmpConn As SqlConnection = Nothing
        Dim sTest As String = ""
        Dim reader As SqlDataReader = Nothing
        Dim strSelect As String = ""
        Try
            ' Open connection
            tmpConn = connOpenNewConnection()
            If tmpConn Is Nothing Then Return True

            strSelect = "SELECT IIF(COUNT(*) IS NULL,0,COUNT(*)) AS COUNTPK FROM " & psTable & " WHERE " & psKeyName & " = '" & Replace(psPK, "'", "''") & "'"
            Using command As New SqlCommand(strSelect, tmpConn)

                reader = command.ExecuteReader()

                If reader.HasRows Then
                    reader.Read()

                    If Not reader.IsDBNull(0) Then
                        ' The count is converted to a string, so a table with no matching rows
                        ' gives "0".
                        sTest = reader("COUNTPK")
                        reader.Close()
                    Else
                        sTest = ""
                    End If
                End If
            End Using

            If sTest = "0" Then
                Return False
            End If

            Return True
        Catch ex As Exception
            Return True
        Finally
            If tmpConn IsNot Nothing Then
                tmpConn.Close()
                tmpConn.Dispose()
            End If
        End Try
    End Function


End Class
