Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Data.Sqlite

''' <summary>
''' A drive folder /T for one run of VtaWeb, started by vtaweb.sh with the SQL Server stand-in on a
''' port of the test's own, and its databases made from sql/. The register's share is /CAJAT/c/Pos.
''' </summary>
Public Class Drive
    Public Const Root As String = "/T"
    Public Const Share As String = "/CAJAT/c/Pos"
    Public Shared ReadOnly Web As String = Root & "/Data/BDWeb.mdf"
    Public Shared ReadOnly Rfc As String = Root & "/Data/BDRfc_LIC_" & Date.Today.Year & ".mdf"
    Private Shared ReadOnly Repo As String = FindRepo(AppContext.BaseDirectory)
    Private ReadOnly intPort As Integer

    ''' <summary>
    ''' An empty drive whose Servidor.txt names the stand-in, with no databases yet.
    ''' </summary>
    Public Sub New(Optional ByVal bolServidor As Boolean = True)
        For Each strDir As String In {Root, "/CAJAT"}
            If Directory.Exists(strDir) Then Directory.Delete(strDir, True)
        Next
        For Each strDir As String In {Root & "/SierraDocs", Root & "/TrfRfc", Root & "/Data", Share}
            Directory.CreateDirectory(strDir)
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        intPort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        If bolServidor Then
            File.WriteAllText(Root & "/SierraDocs/Servidor.txt", $"127.0.0.1,{intPort}{vbLf}CAJAT{vbLf}LIC{vbLf}127.0.0.1,{intPort}{vbLf}")
        End If
    End Sub

    Private Shared Function FindRepo(ByVal strDir As String) As String
        Do Until Directory.Exists(Path.Combine(strDir, "sql"))
            strDir = Path.GetDirectoryName(strDir)
        Loop
        Return strDir
    End Function

    ''' <summary>
    ''' Makes a database file from a schema in sql/.
    ''' </summary>
    Public Shared Sub Create(ByVal strFile As String, ByVal strSchema As String)
        Sql(strFile, File.ReadAllText(Path.Combine(Repo, "sql", strSchema)))
    End Sub

    ''' <summary>
    ''' BDWeb and BDRfc with the rows a first run needs: WebPrm '0001' (tax included at 16%, 30 days,
    ''' tax table 1, character "*", code appended), the tender PLUs, the flags and the catalogues.
    ''' </summary>
    Public Sub MakeDatabases(Optional ByVal strFlags As String = "")
        Create(Web, "BDWeb.sql")
        Create(Rfc, "BDRfc.sql")
        Sql(Web, "INSERT INTO WebPrm VALUES ('0001', '1', 16, 30, 1, '*', '1');
            INSERT INTO WebTab VALUES ('91001', '01'), ('92001', '04'), ('93001', '05')")
        Dim chrVector As Char() = StrDup(100, "0").ToCharArray()
        For Each strFlag As String In strFlags.Split(","c, StringSplitOptions.RemoveEmptyEntries)
            chrVector(CInt(strFlag) - 1) = "1"c
        Next
        Sql(Rfc, "INSERT INTO RfcParametros (RfcParametros_ClaveParametros, RfcParametros_Vector) VALUES ('0001', @p0);
            INSERT INTO RfcPlu VALUES ('00012', 'REFRESCO', '50202300', 'H87');
            INSERT INTO RfcSku VALUES ('750100000001', 'GALLETAS', '50181900', 'XBX');
            INSERT INTO RfcCatSat VALUES ('50202300', 'Bebidas'), ('50181900', 'Galletas');
            INSERT INTO RfcUniSat VALUES ('H87', 'Pieza'), ('XBX', 'Caja');
            INSERT INTO RfcIvas VALUES ('1', 16), ('2', 0)", New String(chrVector))
    End Sub

    ''' <summary>
    ''' Runs the SQL with values as @p0, @p1, ... and returns the rows it reads.
    ''' </summary>
    Public Shared Function Sql(ByVal strFile As String, ByVal strSql As String, ByVal ParamArray values() As Object) As List(Of Object())
        Dim rows As New List(Of Object())
        Using cnn As New SqliteConnection("Data Source=" & strFile & ";Pooling=False")
            cnn.Open()
            Using cmd As SqliteCommand = cnn.CreateCommand()
                cmd.CommandText = strSql
                For intI As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & intI, values(intI))
                Next
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Do While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        rows.Add(row)
                    Loop
                End Using
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>
    ''' The rows of a Web table as text, each value as SQLite holds it, joined by "|".
    ''' </summary>
    Public Shared Function Rows(ByVal strTable As String, Optional ByVal strColumns As String = "*") As String()
        Return Sql(Web, $"SELECT {strColumns} FROM {strTable}").
            Select(Function(r) String.Join("|", r.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))).Order(StringComparer.Ordinal).ToArray()
    End Function

    ''' <summary>
    ''' One line of ORDER1.QUE: each pair is a 1-based column and the text that starts there.
    ''' </summary>
    Public Shared Function Rec(ByVal ParamArray fields() As Object) As String
        Dim chrLine As Char() = Space(125).ToCharArray()
        For intI As Integer = 0 To fields.Length - 1 Step 2
            fields(intI + 1).ToString().CopyTo(0, chrLine, CInt(fields(intI)) - 1, fields(intI + 1).ToString().Length)
        Next
        Return New String(chrLine).TrimEnd()
    End Function

    ''' <summary>
    ''' ORDER1.QUE on the register's share, dated today, with these lines after the date line.
    ''' </summary>
    Public Shared Sub Order(ByVal ParamArray lines() As String)
        Dim strDate As String = Rec(41, Date.Today.ToString("MMddyy"))
        File.WriteAllText(Share & "/ORDER1.QUE", strDate & vbCrLf & String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    ''' <summary>
    ''' Starts VtaWeb as the README says and returns its exit code.
    ''' </summary>
    Public Function Run() As Integer
        Dim info As New ProcessStartInfo("bash", $"{Path.Combine(Repo, "vtaweb.sh")} {Root} {Root}/Data {intPort}")
        Using proc As Process = Process.Start(info)
            proc.WaitForExit()
            Return proc.ExitCode
        End Using
    End Function

    Public Shared Function ErrorLog() As String
        Return File.ReadAllText(Root & "/SierraDocs/ServidorErrorLog.txt")
    End Function
End Class
