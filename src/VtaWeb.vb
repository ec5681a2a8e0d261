' Loads a day of point-of-sale sales into the BDWeb tables WebCta, WebCdx, WebPro, WebDsc and
' WebPag, adding tax and catalog data from the yearly BDRfc database. Main reads the server list,
' tests both databases, reads the flag string and web parameters, purges old rows, and opens the
' connections the helpers reuse. Flag 53 of mVecRfc chooses the source. With it set, rows come
' from yesterday's zipped backup database, attached on the SQL server. Otherwise they come from
' the fixed-width ORDER1.QUE file copied from the POS machine. Both paths end in
' Actualizar_Tablas, which recomputes account totals, payment methods and item net prices. Data
' passes between steps almost entirely through module fields, so each helper relies on its caller
' having set them first.
Imports System.Data.SqlClient
Imports System.IO
Imports ComponentAce.Compression.ZipForge

Module VtaWeb

    ''' <summary>
    ''' BDWeb connection used by most queries and by every statement run through strDatos; several
    ''' helpers open and dispose it themselves, and Main opens it again for the main run.
    ''' </summary>
    Dim cnnBDWeb As New SqlConnection
    ''' <summary>
    ''' Connection to master, used only to drop and attach the backup database.
    ''' </summary>
    Dim cnnBD As New SqlConnection
    ''' <summary>
    ''' Connection to the attached backup database, opened and disposed by each Pdv reader around
    ''' its own query.
    ''' </summary>
    Dim cnnBDPdv As New SqlConnection
    ''' <summary>
    ''' Opened only for the BDRfc connection test and for reading parameters; the long-lived BDRfc
    ''' connections are cnnBDSku and cnnBDRFCIva.
    ''' </summary>
    Dim cnnBDRfc As New SqlConnection
    ''' <summary>
    ''' cnnBDPag, cnnBDCta and cnnBDMpa point at BDWeb and serve the DataSet fills of the payment,
    ''' account and method views in Actualizar_Tablas.
    ''' </summary>
    Dim cnnBDPag As New SqlConnection
    Dim cnnBDCta As New SqlConnection
    Dim cnnBDMpa As New SqlConnection
    ''' <summary>
    ''' cnnBDSku and cnnBDRFCIva point at BDRfc and serve the catalog and tax-rate lookups made for
    ''' each item.
    ''' </summary>
    Dim cnnBDSku As New SqlConnection
    Dim cnnBDRFCIva As New SqlConnection

    ''' <summary>
    ''' Connection strings and database names built in Main; strBDRfc carries the license and the
    ''' current year, so a new year targets a different database.
    ''' </summary>
    Dim strcnnBDWeb, strBDWeb, strcnnBDRfc, strBDRfc As String
    Dim darIvas As SqlDataReader
    Dim dapIvas As New SqlDataAdapter
    Dim strIvas As String
    Dim cmdIvas As New SqlCommand
    ''' <summary>
    ''' strConecBD holds the DROP or attach statement for the backup database; strCnnBD targets that
    ''' database and strCnnBDm targets master, both set by Asignar_conexionPdv.
    ''' </summary>
    Dim strConecBD, strDesconecBD, strCnnBD, strCnnBDm As String
    Dim cmdPdv As New SqlCommand
    Dim DarPdv As SqlDataReader
    Dim strPdv As String
    Dim dapPdv As New SqlDataAdapter()
    Dim dasPdv As New DataSet
    Dim davPdv As New DataView()
    Dim datPdv As New DataTable
    ''' <summary>
    ''' cmdDatos, DarDatos, strDatos and dapDatos are shared by every BDWeb query and statement;
    ''' strDatos is the SQL text that Leer_Fol, Actualiza_datos and Borrar_Tabla execute, so it must
    ''' be set just before each of those calls.
    ''' </summary>
    Dim cmdDatos As New SqlCommand
    Dim DarDatos As SqlDataReader
    Dim strDatos As String
    Dim dapDatos As New SqlDataAdapter()
    Dim dasDatos As New DataSet
    Dim davDatos As New DataView()
    Dim datDatos As New DataTable
    Dim cmdCta As New SqlCommand
    Dim DarCta As SqlDataReader
    Dim strCta As String
    Dim dapCta As New SqlDataAdapter()
    Dim dasCta As New DataSet
    Dim davCta As New DataView()
    Dim datCta As New DataTable
    Dim cmdSku As New SqlCommand
    Dim DarSku As SqlDataReader
    Dim strSku As String
    Dim dapSku As New SqlDataAdapter()
    Dim dasSku As New DataSet
    Dim davSku As New DataView()
    Dim datSku As New DataTable
    Dim cmdPag As New SqlCommand
    Dim DarPag As SqlDataReader
    Dim strPag As String
    Dim dapPag As New SqlDataAdapter()
    Dim dasPag As New DataSet
    Dim davPag As New DataView()
    Dim datPag As New DataTable
    Dim cmdMpa As New SqlCommand
    Dim DarMpa As SqlDataReader
    Dim strMpa As String
    Dim dapMpa As New SqlDataAdapter()
    Dim dasMpa As New DataSet
    Dim davMpa As New DataView()
    Dim datMpa As New DataTable

    ''' <summary>
    ''' Working values for the record in progress, overwritten for each input line or row; strLinea
    ''' also carries the message Grabar_error writes.
    ''' </summary>
    Dim strLinea, strRcd, strB40, strB10, strFol, strFec, strFecG, strPtr, strPlu, strNol As String
    Dim strFecBorG, strFecOG, strIvaInc, strFolCta, strCar, strUpc, strTabIva, strCarX As String
    ''' <summary>
    ''' intDias is the retention in days for Borrar_Venta and intTabIva the tax-table code that
    ''' enables strCar in Asigna_strNol, both read from WebPrm.
    ''' </summary>
    Dim intI, intJ, intDias, intTabIva As Integer
    ''' <summary>
    ''' Money and quantity working values; decSub2 and decDsc2 keep an account's original subtotal
    ''' and discount, and decPorDsc their ratio, which Leer_Fol sets for pricing item lines.
    ''' </summary>
    Dim decP1, decP2, decP3, decP4, decB10, decSub, decIva, decTot, decPro, decDsc, decCan, decUni As Decimal
    Dim decDsc2, decSub2, decPorIva, decUniSiv, decNet, decBru, decUniNet, decPorDsc As Decimal
    Dim datFec, datFecBor, datFecO As DateTime
    Dim dr1 As DataRow
    Dim bolExisteFol As Boolean
    Dim strMp, strCve, strMetPag, strSvr, strSvrErrorLog, strSvrPos, strFue, strDes, strPath As String
    Dim decImp, decImpA, decCam, decPag As Decimal
    Dim intC, intP, intM, intEfe As Integer
    ''' <summary>
    ''' The queue files sit in the Pos folder on the drive of the current directory: Mid of CurDir
    ''' keeps the drive letter and colon, so a current directory on drive D gives D:\Pos\ORDER.QUE.
    ''' </summary>
    Dim strOrder0 As String = Mid(CurDir(), 1, 2) & "\Pos\ORDER.QUE"
    Dim strOrder1 As String = Mid(CurDir(), 1, 2) & "\Pos\ORDER1.QUE"
    Dim strOrderVta As String = Mid(CurDir(), 1, 2) & "\Pos\ORDERVta.QUE"
    Dim strPswBD As String = "<sa_password>"
    Dim strSvrSql As String = "(local)"
    ''' <summary>
    ''' Used by Asignar_conexionPdv to build both the master and the backup-database connection
    ''' strings.
    ''' </summary>
    Public modSvrSql As String
    Public modPathVenta As String
    Public modPswSql As String = "<sa_password>"
    Dim strStaSku, strCveSat, strUniSat, strSkuX As String
    Dim bolExiste As Boolean
    Dim strCveSatDes, strUniSatDes As String
    ''' <summary>
    ''' mstrPathRfc and mPathRfc name the same TrfRfc folder on the current drive; the backup zip is
    ''' copied and extracted there, and its BdPdv and Reps subfolders are deleted after use.
    ''' </summary>
    Public mstrPathRfc As String = Mid(CurDir(), 1, 2) & "\TrfRfc"
    Public mPathRfc As String = Mid(CurDir(), 1, 2) & "\TrfRfc"
    ''' <summary>
    ''' Archive reader used by Descompacta_BkPdv; the one instance is reused, so each use opens and
    ''' then closes an archive.
    ''' </summary>
    Dim ZipForge1 As New ComponentAce.Compression.ZipForge.ZipForge
    Dim strLic, strInsRfc, strLoc As String
    Dim decPorcIva, decUni2, decDscUni As Decimal
    ''' <summary>
    ''' Set by Instalar_VentaPdv when the copy, extraction or attach fails, which makes
    ''' Proceso_registrarPdv skip all registering.
    ''' </summary>
    Dim bolError As Boolean
    Dim strBKaaaammdd, strFechaBK, strBDPdv, strPathPdv As String
    Dim datFecha, datFec1, datFec2 As Date
    Dim strFecha, strBKmmddaaaa, strAaaammdd, strFechaG, strFec1G, strFec2G, strZip, strCarp As String
    Dim strNombrePc, strArch, strHora As String
    ''' <summary>
    ''' mVecRfc is a string of one-character flags read from RfcParametros; position 13 recomputes
    ''' IVA in Registrar_Cuentas and position 53 selects the backup-database path in Main.
    ''' </summary>
    Dim strVector, mVecRfc As String

    Sub Main()
        ' Creates the Pos folder for the queue files; a failure is ignored here and would surface
        ' later when the files are opened.
        strPath = Mid(CurDir(), 1, 2) & "\Pos"
        If Not Directory.Exists(strPath) Then
            Try
                Directory.CreateDirectory(strPath)
            Catch ex As Exception
            End Try
        End If

        strSvr = Mid(CurDir(), 1, 2) & "\SierraDocs\Servidor.txt"
        strSvrErrorLog = Mid(CurDir(), 1, 2) & "\SierraDocs\ServidorErrorLog.txt"

        If File.Exists(strSvr) Then
            ' Lines of the server file, in order: SQL server for BDWeb, machine holding the POS
            ' queue, license code, and SQL instance for BDRfc. Each missing line is caught as an
            ' index error and left empty.
            Dim a As String() = FileToArray(strSvr)

            Try
                strSvrSql = a(0)
            Catch ex As Exception
                strSvrSql = ""
            End Try
            Try
                strSvrPos = a(1)
            Catch ex As Exception
                strSvrPos = ""
            End Try
            Try
                strLic = a(2)
            Catch ex As Exception
                strLic = ""
            End Try
            Try
                strInsRfc = a(3)
            Catch ex As Exception
                strInsRfc = ""
            End Try
            ' The backup database is attached on the server of BDWeb.
            modSvrSql = strSvrSql

            strBDWeb = "BDWeb"
            strcnnBDWeb = "Data Source=" & strSvrSql & ";User ID=sa;Password=" & strPswBD & ";Initial Catalog=" & strBDWeb & ";POOLING=FALSE"
            ' Both connection tests return the exception text or an empty string; a failure is
            ' logged and the run stops before anything is deleted or written.
            If PruebaConexion_BDWeb() <> "" Then
                strLinea = "VtaWeb: No hay conexión a BDWeb. "
                Grabar_error()
                Exit Sub
            End If

            ' The database name joins BDRfc_, the license and the four-digit current year, so
            ' license L01 gives BDRfc_L01_ followed by the year.
            strBDRfc = "BDRfc_" & strLic & "_" & Today.Year.ToString
            strcnnBDRfc = "Data Source=" & strInsRfc & ";User ID=sa;Password=" & strPswBD & ";Initial Catalog=" & strBDRfc & ";POOLING=FALSE"
            If PruebaConexion_BDRfc() <> "" Then
                strLinea = "VtaWeb: No hay conexión a BDRfc. "
                Grabar_error()
                Exit Sub
            End If

            ' Order matters: Leer_Parametros sets mVecRfc for the branch below, and Leer_PrmWeb
            ' sets intDias before Borrar_Venta uses it, along with the IVA settings every later
            ' step reads. These three close and dispose the connection they open, so the
            ' connections are opened again just below.
            Leer_Parametros()
            Leer_PrmWeb()
            Borrar_Venta()

            ' These connections stay open for the whole run and are closed at the end; the helpers
            ' below use them without opening them.
            cnnBDWeb.ConnectionString = strcnnBDWeb
            cnnBDWeb.Open()
            cnnBDCta.ConnectionString = strcnnBDWeb
            cnnBDCta.Open()

            cnnBDPag.ConnectionString = strcnnBDWeb
            cnnBDPag.Open()
            cnnBDMpa.ConnectionString = strcnnBDWeb
            cnnBDMpa.Open()

            cnnBDSku.ConnectionString = strcnnBDRfc
            cnnBDSku.Open()
            cnnBDRFCIva.ConnectionString = strcnnBDRfc
            cnnBDRFCIva.Open()

            ' Flag 53 set: the day before today is loaded from its backup database; strFechaBK in
            ' yyyyMMdd form names both the zip, BK plus the date plus .zip, and the database,
            ' BDPdv plus the date.
            If Mid(mVecRfc, 53, 1) = "1" Then
                datFecha = Today.AddDays(-1)
                strFechaBK = datFecha.Year & Format(datFecha.Month, "00") & Format(datFecha.Day, "00")
                strAaaammdd = strFechaBK
                strFechaG = Format(datFecha.Date, "yyyyMMdd")

                Proceso_registrarPdv()
                ' Drops the attached backup database and deletes the copied zip and extracted
                ' folders once the day is registered.
                Borrar_archivosPdv()

            Else
                ' Queue path: the copied ORDER1.QUE is read three times, first for its header
                ' date, then for account records, then for transaction records.
                ' Registrar_Transacciones needs the accounts already in WebCta to find each line's
                ' folio.
                Copiar_Venta()
                Leer_Fecha()
                Registrar_Cuentas()
                ' Registrar_Transacciones starts from the header date; Leer_FolCta then replaces
                ' datFec with the date of each account it finds.
                datFec = datFecO
                Registrar_Transacciones()
                Actualizar_Tablas()
            End If

            Beep()
            cnnBDRFCIva.Close()
            cnnBDRFCIva.Dispose()
            cnnBDSku.Close()
            cnnBDSku.Dispose()
            cnnBDWeb.Close()
            cnnBDWeb.Dispose()
            cnnBDCta.Close()
            cnnBDCta.Dispose()
            cnnBDPag.Close()
            cnnBDPag.Dispose()
            cnnBDMpa.Close()
            cnnBDMpa.Dispose()
        Else
            ' Without the server file nothing else can be located, so only the error log is
            ' written.
            strLinea = "VtaWeb: No existe el archivo c:\SierraDocs\Servidor.txt"
            Grabar_error()
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Returns the lines of a text file in order. If opening or reading fails, it beeps and returns
    ''' the lines read so far, possibly none; Main's per-line Try blocks then turn missing entries
    ''' into empty strings.
    ''' </summary>
    Function FileToArray(ByVal filePath As String) As String()
        Dim sr As StreamReader = Nothing
        Dim list As New ArrayList
        Try
            ' Open file for reading. '
            sr = New StreamReader(filePath)
            ' Loop over entire file. '
            Do While sr.Peek >= 0
                list.Add(sr.ReadLine())
            Loop
        Catch ex As Exception
            Beep()
        Finally
            ' Close reader. '
            If Not sr Is Nothing Then sr.Close()
        End Try
        ' Return file as array. '
        Return CType(list.ToArray(GetType(String)), String())
    End Function

    ''' <summary>
    ''' Purges rows older than the retention period from the five web tables. With intDias 30 the
    ''' cutoff is today minus 30 days as yyyyMMdd, and rows dated before it are deleted; with
    ''' intDias 0 the cutoff is today, so every earlier day is removed. Borrar_Tabla swallows the
    ''' failure of a single DELETE.
    ''' </summary>
    Private Sub Borrar_Venta()
        cnnBDWeb.ConnectionString = strcnnBDWeb
        cnnBDWeb.Open()

        datFecBor = Now.AddDays(-intDias)
        strFecBorG = Format(datFecBor.Date, "yyyyMMdd")

        strDatos = "DELETE WebCta WHERE WebCta_Fec < " & PreparaStr(strFecBorG)
        Borrar_Tabla()
        strDatos = "DELETE WebCdx WHERE WebCdx_Fec < " & PreparaStr(strFecBorG)
        Borrar_Tabla()
        strDatos = "DELETE WebPro WHERE WebPro_Fec < " & PreparaStr(strFecBorG)
        Borrar_Tabla()
        strDatos = "DELETE WebDsc WHERE WebDsc_Fec < " & PreparaStr(strFecBorG)
        Borrar_Tabla()
        strDatos = "DELETE WebPag WHERE WebPag_Fec < " & PreparaStr(strFecBorG)
        Borrar_Tabla()

        cnnBDWeb.Close()
        cnnBDWeb.Dispose()
    End Sub

    ''' <summary>
    ''' Reads row 0001 of WebPrm into the IVA and naming settings. Without a row, the defaults below
    ''' stay: IVA included at 16 percent. With a row, each unreadable column gets its own fallback,
    ''' so a null rate becomes 0 and a null flag becomes "0", not the defaults.
    ''' </summary>
    Private Sub Leer_PrmWeb()

        strIvaInc = "1"
        decPorIva = "16.0000"
        Try
            cnnBDWeb.ConnectionString = strcnnBDWeb
            cnnBDWeb.Open()
            ' Column order: 1 IVA-included flag, 2 IVA percent, 3 retention days, 4 tax-table
            ' code, 5 text for strCar, 6 flag that appends the item code to item names.
            strDatos = "SELECT * FROM WebPrm WHERE WebPrm_Cve = " & PreparaStr("0001")
            cmdDatos = New SqlCommand(strDatos, cnnBDWeb)
            dapDatos.SelectCommand = New SqlCommand(strDatos, cnnBDWeb)
            DarDatos = cmdDatos.ExecuteReader
            If DarDatos.HasRows Then
                If DarDatos.Read Then
                    Try
                        strIvaInc = DarDatos.GetString(1)
                    Catch ex As Exception
                        strIvaInc = "0"
                    End Try
                    Try
                        decPorIva = DarDatos.GetDecimal(2)
                    Catch ex As Exception
                        decPorIva = 0
                    End Try
                    Try
                        intDias = DarDatos.GetInt32(3)
                    Catch ex As Exception
                        intDias = 0
                    End Try
                    Try
                        intTabIva = DarDatos.GetInt32(4)
                    Catch ex As Exception
                        intTabIva = 3
                    End Try
                    Try
                        strCar = DarDatos.GetString(5)
                    Catch ex As Exception
                        strCar = ""
                    End Try
                    Try
                        strUpc = DarDatos.GetString(6)
                    Catch ex As Exception
                        strUpc = "0"
                    End Try
                End If
            End If
            Exit Sub
        Catch ex As Exception
            Exit Sub
        Finally
            cmdDatos.Dispose()
            dapDatos.Dispose()
            DarDatos.Close()
            cnnBDWeb.Close()
            cnnBDWeb.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Takes the sales date from the first line of ORDER1.QUE: month in columns 41-42, day in 43-44
    ''' and two-digit year in 45-46, with 20 put in front. strFecOG is that date as yyyyMMdd,
    ''' written as the date of every row inserted from the file.
    ''' </summary>
    Private Sub Leer_Fecha()
        FileOpen(1, strOrder1, OpenMode.Input)
        strLinea = LineInput(1)
        datFecO = DateSerial("20" & Mid(strLinea, 45, 2), Mid(strLinea, 41, 2), Mid(strLinea, 43, 2))
        strFecOG = Format(datFecO.Date, "yyyyMMdd")
        FileClose(1)
    End Sub

    ''' <summary>
    ''' Writes one WebCta row per account record of ORDER1.QUE, a line whose column 9 is 0; the intI
    ''' &gt; 1 test skips the header line. Accounts whose folio is already in WebCta are skipped, so
    ''' processing the same file again adds nothing here.
    ''' </summary>
    Private Sub Registrar_Cuentas()
        FileOpen(1, strOrder1, OpenMode.Input)
        intI = 0
        Do While Not EOF(1)
            intI = intI + 1
            strLinea = LineInput(1)
            If intI > 1 Then
                decSub = 0
                decIva = 0
                decTot = 0
                ' Register key: column 16 followed by columns 1-4, trimmed and left-padded with
                ' zeros to five characters; a blank column 16 and 0123 give 00123.
                strRcd = Mid(strLinea, 16, 1) & Mid(strLinea, 1, 4)
                strRcd = StrDup(5 - Len(strRcd.Trim), "0") & strRcd.Trim
                Select Case Mid(strLinea, 9, 1)
                    Case "0"
                        ' The folio is four base-40 characters at columns 95-98, turned into six
                        ' decimal digits by Convertir_Base40_a_Base10.
                        strB40 = Mid(strLinea, 95, 4)
                        If strB40 <> "" Then
                            Convertir_Base40_a_Base10()
                        Else
                            strB10 = ""
                        End If
                        strFol = strB10
                        strFec = Mid(strLinea, 10, 6)
                        Try
                            datFec = DateSerial("20" & Mid(strFec, 5, 2), Mid(strFec, 1, 2), Mid(strFec, 3, 2))
                        Catch ex As Exception
                            datFec = Today.Date
                        End Try
                        strFecG = Format(datFec.Date, "yyyyMMdd")
                        ' Columns 46-53 hold the subtotal and 54-61 the IVA; text that does not
                        ' convert to a number counts as 0, and accounts without a positive
                        ' subtotal are not stored.
                        Try
                            decSub = Mid(strLinea, 46, 8)
                        Catch ex As Exception
                            decSub = 0
                        End Try
                        If decSub > 0 Then
                            Try
                                decIva = Mid(strLinea, 54, 8)
                            Catch ex As Exception
                                decIva = 0
                            End Try
                            ' Flag 13 replaces the file's IVA with the WebPrm rate: a subtotal of
                            ' 100 at 16 percent gives 16.0000.
                            If Mid(mVecRfc, 13, 1) = "1" Then
                                decIva = decSub * (decPorIva / 100)
                                decIva = Math.Round(decIva, 4)
                            End If
                            decNet = 0
                            decDsc = 0
                            decPro = 0
                            decBru = 0
                            decSub2 = 0
                            decDsc2 = 0
                            ' strPtr keeps the register key, which Registrar_Transacciones later
                            ' matches against WebCta_Ptr.
                            strPtr = strRcd
                            If decSub > 0 Then
                                Try
                                    decCam = Mid(strLinea, 70, 8)
                                Catch ex As Exception
                                    decCam = 0
                                End Try
                                ' Leer_Fol also loads decSub2 and decDsc2 from an existing row;
                                ' for a new account they stay 0 as set above.
                                strDatos = "SELECT * FROM WebCta WHERE WebCta_Fol = " & PreparaStr(strFol)
                                Leer_Fol()
                                If bolExisteFol = False Then
                                    ' Location code from column 111; a blank, or anything Val
                                    ' reads below 1, becomes 1.
                                    strLoc = Mid(strLinea, 111, 1)
                                    If Val(strLoc) < 1 Then
                                        strLoc = "1"
                                    End If
                                    Grabar_Cta()
                                End If
                            End If
                        End If
                End Select
            End If
        Loop
        FileClose(1)
    End Sub

    ''' <summary>
    ''' Second pass over ORDER1.QUE, for lines whose column 9 is 1. Each line is tied to its account
    ''' by the register key in columns 117-121 and the current date. A line whose PLU starts with 9
    ''' is written as a payment, discount or promotion; any other line is written as an item.
    ''' Discount, promotion and item inserts first check for an existing row with the same folio,
    ''' date and register key.
    ''' </summary>
    Private Sub Registrar_Transacciones()
        FileOpen(1, strOrder1, OpenMode.Input)
        intI = 0
        Do While Not EOF(1)
            intI = intI + 1
            strLinea = LineInput(1)
            If intI > 1 Then
                strRcd = Mid(strLinea, 16, 1) & Mid(strLinea, 1, 4)
                strRcd = StrDup(5 - Len(strRcd.Trim), "0") & strRcd.Trim
                Select Case Mid(strLinea, 9, 1)
                    Case "1"
                        ' Columns: 117-121 register key of the account, 31-35 PLU, 49-60 SKU code,
                        ' 78 tax-table code; a G or R in column 80 marks an item priced by SKU,
                        ' anything else by PLU.
                        strPtr = Mid(strLinea, 117, 5)
                        strPlu = Mid(strLinea, 31, 5)
                        strSkuX = Mid(strLinea, 49, 12)
                        strTabIva = Mid(strLinea, 78, 1)
                        If Mid(strLinea, 80, 1) = "G" Or Mid(strLinea, 80, 1) = "R" Then
                            strStaSku = "0"
                        Else
                            strStaSku = "1"
                        End If
                        Asigna_strNol()
                        strFolCta = ""
                        strFecG = Format(datFec.Date, "yyyyMMdd")
                        ' The lookup uses strFecG from the date left by the previous match, or the
                        ' header date for the first line. A match sets strFolCta and datFec from
                        ' the account; without one, strFolCta stays empty and the inserts below
                        ' carry a null folio.
                        Leer_FolCta()
                        Select Case Mid(strLinea, 31, 1)
                            Case "9"
                                Try
                                    strNol = Mid(strLinea, 37, 8).Trim
                                Catch ex As Exception
                                    strNol = ""
                                End Try
                                Try
                                    decPag = Mid(strLinea, 70, 8)
                                Catch ex As Exception
                                    decPag = 0
                                End Try
                                ' Columns 70-77 hold the amount; a positive amount on a 9 PLU
                                ' other than 94 is stored as a payment, with its method code taken
                                ' from WebTab.
                                If decPag > 0 Then
                                    If Mid(strLinea, 31, 2) <> "94" Then
                                        Grabar_Pag()
                                    End If
                                End If

                                ' Lines with V in column 30 produce no discount, promotion or item
                                ' row.
                                If Mid(strLinea, 30, 1) <> "V" Then
                                    Select Case Mid(strLinea, 31, 2)
                                        ' PLU 94: the amount in columns 70-77 is a discount on the
                                        ' account.
                                        Case "94"
                                            Try
                                                decDsc = Mid(strLinea, 70, 8)
                                            Catch ex As Exception
                                                decDsc = 0
                                            End Try
                                            strNol = Mid(strLinea, 37, 8).Trim
                                            If decDsc > 0 Then
                                                strDatos = "SELECT * FROM WebDsc WHERE WebDsc_Fol = " & PreparaStr(strFolCta) & " AND WebDsc_Fec = " & PreparaStr(strFecG) & " AND WebDsc_Reg = " & PreparaStr(strRcd)
                                                Leer_Fol()
                                                If bolExisteFol = False Then
                                                    Grabar_Dsc()
                                                End If
                                            End If
                                        ' Other 9 PLUs: columns 62-69 carry a promotion amount
                                        ' stored in WebPro; the same line may already have
                                        ' produced a payment row from columns 70-77.
                                        Case Else
                                            Try
                                                decPro = Mid(strLinea, 62, 8)
                                            Catch ex As Exception
                                                decPro = 0
                                            End Try
                                            strNol = Mid(strLinea, 37, 8).Trim
                                            If decPro > 0 Then
                                                strDatos = "SELECT * FROM WebPro WHERE WebPro_Fol = " & PreparaStr(strFolCta) & " AND WebPro_Fec = " & PreparaStr(strFecG) & " AND WebPro_Reg = " & PreparaStr(strRcd)
                                                Leer_Fol()
                                                If bolExisteFol = False Then
                                                    Grabar_Prop()
                                                End If
                                            End If
                                    End Select
                                End If

                            Case Else
                                If Mid(strLinea, 30, 1) <> "V" Then
                                    ' A period in column 66 marks a decimal quantity in columns
                                    ' 61-68; otherwise the quantity is the single digit in column
                                    ' 29. A zero quantity is treated as 1 so the division below
                                    ' cannot fail.
                                    If Mid(strLinea, 66, 1) = "." Then
                                        Try
                                            decCan = Mid(strLinea, 61, 8)
                                        Catch ex As Exception
                                            decCan = 1
                                        End Try
                                    Else
                                        Try
                                            decCan = Mid(strLinea, 29, 1)
                                        Catch ex As Exception
                                            decCan = 1
                                        End Try
                                    End If
                                    Try
                                        decSub = Mid(strLinea, 70, 8)
                                    Catch ex As Exception
                                        decSub = 0
                                    End Try
                                    If decCan = 0 Then
                                        decCan = 1
                                    End If
                                    ' Unit price from the line total: 45.00 for 3 units gives
                                    ' 15.0000, and 10.00 for 1.250 gives 8.0000.
                                    decUni = decSub / decCan
                                    decUni = Math.Round(decUni, 4)
                                    decUniNet = 0
                                    Asigna_strNol()
                                    If decSub > 0 Then
                                        strDatos = "SELECT * FROM WebCdx WHERE WebCdx_Fol = " & PreparaStr(strFolCta) & " AND WebCdx_Fec = " & PreparaStr(strFecG) & " AND WebCdx_Reg = " & PreparaStr(strRcd)
                                        Leer_Fol()
                                        If bolExisteFol = False Then
                                            ' SKU items look up RfcSku by the code in columns
                                            ' 49-60, and PLU items look up RfcPlu by the PLU. Both
                                            ' return the product and unit keys whose descriptions
                                            ' are read next. Leer_Iva then gets the rate for the
                                            ' item's tax table, using table 0 when column 78 is
                                            ' blank.
                                            Select Case strStaSku
                                                Case "0"
                                                    strSku = "SELECT * FROM RfcSku WHERE RfcSku_Cve = " & PreparaStr(strSkuX)
                                                Case "1"
                                                    strSku = "SELECT * FROM RfcPlu WHERE RfcPlu_Cve = " & PreparaStr(strPlu)
                                            End Select
                                            Leer_Sku()
                                            strSku = "SELECT * FROM RfcCatSat WHERE RfcCatSat_Cve = " & PreparaStr(strCveSat)
                                            Leer_Des()
                                            strCveSatDes = strDes
                                            strSku = "SELECT * FROM RfcUniSat WHERE RfcUniSat_Cve = " & PreparaStr(strUniSat)
                                            Leer_Des()
                                            strUniSatDes = strDes
                                            If strTabIva = "" Then
                                                strTabIva = "0"
                                            End If
                                            Leer_Iva()
                                            Grabar_Cdx()
                                        End If
                                    End If
                                End If
                        End Select
                End Select
            End If
        Loop
        FileClose(1)
    End Sub

    ''' <summary>
    ''' Sets decPorcIva to the percent in column 1 of the RfcIvas row for strTabIva. With no row it
    ''' stays 16; with a row whose value cannot be read it becomes 0. Runs on cnnBDRFCIva, which
    ''' Main keeps open.
    ''' </summary>
    Private Sub Leer_Iva()
        Try
            decPorcIva = 16
            strIvas = "SELECT * FROM RfcIvas WHERE RfcIvas_ClaveIva = " & PreparaStr(strTabIva)
            cmdIvas = New SqlCommand(strIvas, cnnBDRFCIva)
            dapIvas.SelectCommand = New SqlCommand(strIvas, cnnBDRFCIva)
            darIvas = cmdIvas.ExecuteReader
            If darIvas.HasRows Then
                If darIvas.Read Then
                    Try
                        decPorcIva = darIvas.GetDecimal(1)
                    Catch ex As Exception
                        decPorcIva = 0
                    End Try
                End If
            End If
            Exit Sub
        Catch ex As Exception
            Exit Sub
        Finally
            cmdIvas.Dispose()
            dapIvas.Dispose()
            darIvas.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the catalog query in strSku and returns column 1 of the first row, trimmed, in strDes.
    ''' An empty key reaches the query as NULL through PreparaStr. Under SQL Server's default null
    ''' comparison that equality matches no row, so strDes stays empty.
    ''' </summary>
    Private Sub Leer_Des()
        Try
            strDes = ""
            bolExiste = False
            cmdSku = New SqlCommand(strSku, cnnBDSku)
            dapSku.SelectCommand = New SqlCommand(strSku, cnnBDSku)
            DarSku = cmdSku.ExecuteReader
            If DarSku.HasRows Then
                If DarSku.Read Then
                    Try
                        strDes = DarSku.GetString(1).Trim
                    Catch ex As Exception
                        strDes = ""
                    End Try
                    bolExiste = True
                End If
            End If
            Exit Sub
        Catch ex As Exception
            Exit Sub
        Finally
            cmdSku.Dispose()
            dapSku.Dispose()
            DarSku.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the item query in strSku and keeps columns 2 and 3 of the first row in strCveSat and
    ''' strUniSat, the keys for the RfcCatSat and RfcUniSat lookups. Both are cleared first, so an
    ''' item without a catalog row passes empty keys on.
    ''' </summary>
    Private Sub Leer_Sku()
        Try
            strCveSat = ""
            strUniSat = ""
            bolExiste = False
            cmdSku = New SqlCommand(strSku, cnnBDSku)
            dapSku.SelectCommand = New SqlCommand(strSku, cnnBDSku)
            DarSku = cmdSku.ExecuteReader
            If DarSku.HasRows Then
                If DarSku.Read Then
                    Try
                        strCveSat = DarSku.GetString(2).Trim
                    Catch ex As Exception
                        strCveSat = ""
                    End Try
                    Try
                        strUniSat = DarSku.GetString(3).Trim
                    Catch ex As Exception
                        strUniSat = ""
                    End Try
                    bolExiste = True
                End If
            End If
            Exit Sub
        Catch ex As Exception
            Exit Sub
        Finally
            cmdSku.Dispose()
            dapSku.Dispose()
            DarSku.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the item name for WebCdx. SKU items, marked by G or R in column 80, take columns
    ''' 37-48 and get strCar as strCarX when the item's tax table equals intTabIva. PLU items take
    ''' columns 46-60 and get no strCarX. With strUpc 1 the code is appended after two spaces, so a
    ''' 12-character name plus a 12-character SKU gives 26 characters, which Grabar_Cdx cuts to 24.
    ''' </summary>
    Private Sub Asigna_strNol()
        strCarX = ""
        If Mid(strLinea, 80, 1) = "G" Or Mid(strLinea, 80, 1) = "R" Then
            strNol = Mid(strLinea, 37, 12).Trim
            If strUpc = "1" Then
                strNol = strNol & "  " & strSkuX
            End If
            If strTabIva = intTabIva.ToString Then
                strCarX = strCar
            End If
        Else
            strNol = Mid(strLinea, 46, 15).Trim
            If strUpc = "1" Then
                strNol = strNol & "  " & strPlu
            End If
            strCarX = ""
        End If
    End Sub

    ''' <summary>
    ''' Runs the query in strDatos on cnnBDWeb and sets bolExisteFol when a row exists. It also
    ''' reads columns 10 and 11 as decimals; in WebCta these are the columns Grabar_Cta fills with
    ''' decSub2 and decDsc2. decPorDsc is set to their ratio, so 10 over 200 gives 0.05. Callers
    ''' checking WebCdx, WebPro or WebDsc use only bolExisteFol.
    ''' </summary>
    Private Sub Leer_Fol()
        decPorDsc = 0
        Try
            bolExisteFol = False
            cmdDatos = New SqlCommand(strDatos, cnnBDWeb)
            dapDatos.SelectCommand = New SqlCommand(strDatos, cnnBDWeb)
            DarDatos = cmdDatos.ExecuteReader
            If DarDatos.HasRows Then
                If DarDatos.Read Then
                    Try
                        decSub2 = DarDatos.GetDecimal(10)
                    Catch ex As Exception
                        decSub2 = 0
                    End Try
                    Try
                        decDsc2 = DarDatos.GetDecimal(11)
                    Catch ex As Exception
                        decDsc2 = 0
                    End Try
                    If decSub2 > 0 Then
                        decPorDsc = decDsc2 / decSub2
                    Else
                        decPorDsc = 0
                    End If
                    bolExisteFol = True
                End If
            End If
            Exit Sub
        Catch ex As Exception
            Exit Sub
        Finally
            cmdDatos.Dispose()
            dapDatos.Dispose()
            DarDatos.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Finds the account with register key strPtr on date strFecG. Returns its folio from column 1
    ''' in strFolCta and its date from column 2 in datFec, matching the order Grabar_Cta inserts
    ''' them. With no match, strFolCta is empty and datFec is left unchanged.
    ''' </summary>
    Private Sub Leer_FolCta()
        Try
            Try
                bolExisteFol = False
                strFolCta = ""
                strDatos = "SELECT * FROM WebCta WHERE WebCta_Ptr = " & PreparaStr(strPtr) & " AND WebCta_Fec = " & PreparaStr(strFecG)
                cmdDatos = New SqlCommand(strDatos, cnnBDWeb)
                dapDatos.SelectCommand = New SqlCommand(strDatos, cnnBDWeb)
                DarDatos = cmdDatos.ExecuteReader
                If DarDatos.HasRows Then
                    If DarDatos.Read Then
                        Try
                            strFolCta = DarDatos.GetString(1)
                        Catch ex As Exception
                            strFolCta = ""
                        End Try
                        Try
                            datFec = DarDatos.GetDateTime(2)
                        Catch ex As Exception
                            datFec = Today.Date
                        End Try
                        bolExisteFol = True
                    End If
                End If
                Exit Sub
            Catch ex As Exception
                Exit Sub
            End Try
        Finally
            cmdDatos.Dispose()
            dapDatos.Dispose()
            DarDatos.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Finishes every account and item still at status 0. For each account it recomputes subtotal,
    ''' discount, net, IVA, total, promotions and gross, and builds the list of payment methods. It
    ''' then sets each item's net unit price and discount from its account's discount ratio. Finally
    ''' all WebCta and WebCdx rows are set to status 1, so the next run's views see only new rows.
    ''' </summary>
    Private Sub Actualizar_Tablas()

        Cargar_Cuentas()
        For intI As Integer = 0 To davCta.Count - 1
            Try
                dr1 = dasCta.Tables("tabCta").Rows(intI)
                Try
                    strFol = dr1("aFol").Trim
                Catch ex As Exception
                    strFol = ""
                End Try
                Try
                    strPtr = dr1("aPtr")
                Catch ex As Exception
                    strPtr = ""
                End Try
                Try
                    datFec = dr1("aFec")
                Catch ex As Exception
                    datFec = Today.Date
                End Try
                strFecG = Format(datFec.Date, "yyyyMMdd")
                Try
                    decSub = dr1("aSub")
                Catch ex As Exception
                    decSub = 0
                End Try
                Try
                    decCam = dr1("aCam")
                Catch ex As Exception
                    decCam = 0
                End Try
                Try
                    decDsc = davCta.Item(intI).Item("aDsc")
                Catch ex As Exception
                    decDsc = 0
                End Try
                ' Promotions for the folio are summed from WebPro; with none, SUM returns NULL,
                ' the conversion fails and decPro is 0.
                strDatos = "SELECT SUM(WebPro_Imp) FROM WebPro WHERE WebPro_Fol = " & PreparaStr(strFol)
                cmdDatos = New SqlCommand(strDatos, cnnBDWeb)
                Try
                    decPro = cmdDatos.ExecuteScalar
                Catch ex As Exception
                    decPro = 0
                End Try
                decSub2 = decSub
                decDsc2 = decDsc
                If decDsc2 > 0 Then
                    decPorDsc = decSub2 / decDsc2
                Else
                    decPorDsc = 0
                End If
                ' IVA-included prices: the tax is taken out of the total. Subtotal 116 with
                ' discount 11.6 at 16 percent gives total 104.4, net 90.0000, IVA 14.4, subtotal
                ' 100.0000 and discount 10.0000; gross adds the promotions to the total.
                If strIvaInc = "1" Then
                    decTot = decSub - decDsc
                    decNet = decTot / (1 + (decPorIva / 100))
                    decNet = Math.Round(decNet, 4)
                    decIva = decTot - decNet
                    decBru = decTot + decPro
                    decSub = decSub / (1 + (decPorIva / 100))
                    decSub = Math.Round(decSub, 4)
                    decDsc = decSub - decNet
                Else
                    strDatos = "SELECT WebCta_Iva FROM WebCta WHERE WebCta_Fol = " & PreparaStr(strFol)
                    cmdDatos = New SqlCommand(strDatos, cnnBDWeb)
                    Try
                        decIva = cmdDatos.ExecuteScalar
                    Catch ex As Exception
                        decIva = 0
                    End Try
                    decNet = decSub - decDsc
                    decTot = decNet + decIva
                    decBru = decTot + decPro
                End If
                strMetPag = ""
                ' Payments of the folio are added per method into the method view; the view is
                ' reloaded for each account, so amounts from the previous account do not carry
                ' over.
                Cargar_Pagos()
                Cargar_VistaMpa()
                strMp = ""
                intEfe = 0
                For intC As Integer = 0 To davPag.Count - 1
                    Try
                        strMp = davPag.Item(intC).Item("aMetPag").ToString.Trim
                    Catch ex As Exception
                        strMp = "01"
                    End Try
                    If strMp = "01" Then
                        intEfe = intEfe + 1
                    End If
                    Try
                        decImp = davPag.Item(intC).Item("aImp")
                    Catch ex As Exception
                        decImp = 0
                    End Try
                    For intP As Integer = 0 To davMpa.Count - 1
                        Try
                            strCve = davMpa.Item(intP).Item("aCve").ToString.Trim
                        Catch ex As Exception
                            strCve = "01"
                        End Try
                        If strCve = strMp Then
                            Try
                                decImpA = davMpa.Item(intP).Item("aImp")
                            Catch ex As Exception
                                decImpA = 0
                            End Try
                            ' The change in decCam is added only to the first payment with code
                            ' 01, so it is counted once even when the account has several such
                            ' payments.
                            If strMp = "01" Then
                                If intEfe = 1 Then
                                    davMpa.Item(intP).Item("aImp") = decImpA + decImp + decCam
                                Else
                                    davMpa.Item(intP).Item("aImp") = decImpA + decImp
                                End If
                            Else
                                davMpa.Item(intP).Item("aImp") = decImpA + decImp
                            End If
                            Exit For
                        End If
                    Next
                Next
                ' After sorting by amount, the codes of methods with a non-zero amount are joined
                ' in descending order: 300 under 04 and 120 under 01 give "04,01". When the first
                ' method has no amount, or the view is empty, the result is 01.
                davMpa.Sort = "aImp DESC"
                strMetPag = ""
                If davMpa.Count = 0 Then
                    strMetPag = "01"
                End If
                For intP As Integer = 0 To davMpa.Count - 1
                    Try
                        strCve = davMpa.Item(intP).Item("aCve").ToString.Trim
                    Catch ex As Exception
                        strCve = "01"
                    End Try
                    Try
                        decImp = davMpa.Item(intP).Item("aImp")
                    Catch ex As Exception
                        decImp = 0
                    End Try
                    If decImp = 0 Then
                        If strMetPag <> "" Then
                            Exit For
                        End If
                        strMetPag = "01"
                        Exit For
                    End If
                    If strMetPag = "" Then
                        strMetPag = strCve
                    Else
                        strMetPag = strMetPag & "," & strCve
                    End If
                Next
                ' Writes the recomputed values back; decSub2 and decDsc2 keep the amounts read
                ' from the view before the IVA split.
                strDatos = "UPDATE WebCta SET WebCta_Sub = " & PreparaStr(decSub) & " ,WebCta_Dsc = " & PreparaStr(decDsc) & " ,WebCta_Net = " & PreparaStr(decNet) & " ,WebCta_Iva = " & PreparaStr(decIva) & " ,WebCta_Tot = " & PreparaStr(decTot) & " ,WebCta_Pro = " & PreparaStr(decPro) & " ,WebCta_Bru = " & PreparaStr(decBru) & " ,WebCta_Sub2 = " & PreparaStr(decSub2) & " ,WebCta_Dsc2 = " & PreparaStr(decDsc2) & " ,WebCta_MetPag = " & PreparaStr(strMetPag) & " WHERE WebCta_Fol = " & PreparaStr(strFol)
                dapDatos.UpdateCommand = New SqlCommand(strDatos, cnnBDWeb)
                Actualiza_datos()

            Catch ex As Exception
            End Try
        Next

        ' Item pass: for each item, Leer_Fol reloads its account to get decPorDsc, the discount
        ' share of the subtotal, which is then spread over each unit.
        Cargar_Transacciones()
        For intJ = 0 To davDatos.Count - 1
            Try
                dr1 = dasDatos.Tables("tabCdx").Rows(intJ)
                strFol = dr1("aFol")
                strRcd = dr1("aReg")
                decCan = dr1("aCan")
                decUni = dr1("aUni")
                strDatos = "SELECT * FROM WebCta WHERE WebCta_Fol = " & PreparaStr(strFol)
                Leer_Fol()
                ' A unit of 11.6 at 16 percent IVA gives 10.0000 before tax; with decPorDsc 0.05
                ' the net unit is 9.5000, and 2 units give a discount of 1.0000.
                If strIvaInc = "1" Then
                    decUniNet = decUni / (1 + (decPorIva / 100))
                    decUniSiv = decUniNet
                    decUniNet = decUniNet * (1 - decPorDsc)
                    decDscUni = (decUniSiv - decUniNet) * decCan
                Else
                    decUniNet = decUni
                    decUniSiv = decUni
                    decUniNet = decUniNet * (1 - decPorDsc)
                    decDscUni = (decUniSiv - decUniNet) * decCan
                End If
                decUniNet = Math.Round(decUniNet, 4)
                decUniSiv = Math.Round(decUniSiv, 4)
                decDscUni = Math.Round(decDscUni, 4)
                strDatos = "UPDATE WebCdx SET WebCdx_UniNet = " & PreparaStr(decUniNet) & " ,WebCdx_Uni2 = " & PreparaStr(decUniSiv) & " ,WebCdx_Dsc2 = " & PreparaStr(decDscUni) & " WHERE WebCdx_Fol = " & PreparaStr(strFol) & " AND WebCdx_Reg = " & PreparaStr(strRcd)
                dapDatos.UpdateCommand = New SqlCommand(strDatos, cnnBDWeb)
                Actualiza_datos()
            Catch ex As Exception
            End Try
        Next
        ' These updates have no WHERE clause, so every row of both tables is marked, including
        ' rows written by earlier runs.
        strDatos = "UPDATE WebCta SET WebCta_Sta = " & PreparaStr("1")
        dapDatos.UpdateCommand = New SqlCommand(strDatos, cnnBDWeb)
        Actualiza_datos()
        strDatos = "UPDATE WebCdx SET WebCdx_Sta = " & PreparaStr("1")
        dapDatos.UpdateCommand = New SqlCommand(strDatos, cnnBDWeb)
        Actualiza_datos()
    End Sub

    ''' <summary>
    ''' Loads the accounts still at status 0 from vwCta into davCta, which Actualizar_Tablas walks
    ''' by index alongside the rows of tabCta. A failed fill is swallowed and davCta keeps its
    ''' previous view.
    ''' </summary>
    Private Sub Cargar_Cuentas()
        Try
            strCta = "SELECT * FROM vwCta  WHERE aSta = " & PreparaStr("0")
            dapCta.SelectCommand = New SqlCommand(strCta, cnnBDCta)
            dasCta = New DataSet
            dapCta.Fill(dasCta, "tabCta")
            datCta = dasCta.Tables("tabCta")
            If dasCta IsNot Nothing Then
                davCta = New DataView
                davCta = dasCta.Tables("tabCta").DefaultView
            End If
        Catch ex As Exception
        Finally
            dapCta.Dispose()
            dasCta.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Loads the payments of folio strFol from vwPag into davPag; if the fill fails, davPag keeps
    ''' the previous account's view.
    ''' </summary>
    Private Sub Cargar_Pagos()
        Try
            strPag = "SELECT * FROM vwPag  WHERE aFol = " & PreparaStr(strFol)
            dapPag.SelectCommand = New SqlCommand(strPag, cnnBDPag)
            dasPag = New DataSet
            dapPag.Fill(dasPag, "tabPag")
            datPag = dasPag.Tables("tabPag")
            If dasPag IsNot Nothing Then
                davPag = New DataView
                davPag = dasPag.Tables("tabPag").DefaultView
            End If
        Catch ex As Exception
        Finally
            dapPag.Dispose()
            dasPag.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Loads every row of vwMpa, the payment methods with their aImp amounts, into davMpa;
    ''' Actualizar_Tablas adds payments into aImp in this in-memory copy only.
    ''' </summary>
    Private Sub Cargar_VistaMpa()
        Try
            strMpa = "SELECT * FROM vwMpa "
            dapMpa.SelectCommand = New SqlCommand(strMpa, cnnBDMpa)
            dasMpa = New DataSet
            dapMpa.Fill(dasMpa, "tabMpa")
            datMpa = dasMpa.Tables("tabMpa")
            If dasMpa IsNot Nothing Then
                davMpa = New DataView
                davMpa = dasMpa.Tables("tabMpa").DefaultView
            End If
        Catch ex As Exception
        Finally
            dapMpa.Dispose()
            dasMpa.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Loads the items still at status 0 from vwCdx into davDatos for the second loop of
    ''' Actualizar_Tablas.
    ''' </summary>
    Private Sub Cargar_Transacciones()
        Try
            strDatos = "SELECT * FROM vwCdx WHERE aSta = " & PreparaStr("0")
            dapDatos.SelectCommand = New SqlCommand(strDatos, cnnBDWeb)
            dasDatos = New DataSet
            dapDatos.Fill(dasDatos, "tabCdx")
            datDatos = dasDatos.Tables("tabCdx")
            If dasDatos IsNot Nothing Then
                davDatos = New DataView
                davDatos = dasDatos.Tables("tabCdx").DefaultView
            End If
        Catch ex As Exception
        Finally
            dapDatos.Dispose()
            dasDatos.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts an account into WebCta with values in table column order. The values are register
    ''' key, folio, sales date strFecOG, subtotal, discount, net, IVA, total, promotions and gross.
    ''' Then come the original subtotal and discount, status 0, a null column, change and location.
    ''' Actualiza_datos logs a failed insert.
    ''' </summary>
    Private Sub Grabar_Cta()
        Try
            Try
                strDatos = "INSERT INTO WebCta VALUES (" & PreparaStr(strPtr) & "," & PreparaStr(strFol) & "," & _
                    PreparaStr(strFecOG) & "," & _
                    PreparaStr(decSub) & "," & PreparaStr(decDsc) & "," & PreparaStr(decNet) & "," & PreparaStr(decIva) & "," & PreparaStr(decTot) & "," & _
                    PreparaStr(decPro) & "," & PreparaStr(decBru) & "," & PreparaStr(decSub2) & "," & PreparaStr(decDsc2) & "," & PreparaStr("0") & "," & _
                    PreparaStr("") & "," & PreparaStr(decCam) & "," & PreparaStr(strLoc) & ")"
                dapDatos.InsertCommand = New SqlCommand(strDatos, cnnBDWeb)
                Actualiza_datos()
                Exit Sub
            Catch ex As Exception
                Exit Sub
            End Try
        Finally
            dapDatos.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Inserts an item into WebCdx with status 0 and unit PZA. Descriptions are cut to 200
    ''' characters and the name to 24, and PLU items store a null SKU. decUniNet and decDscUni hold
    ''' whatever the caller computed; Actualizar_Tablas rewrites them for rows still at status 0.
    ''' </summary>
    Private Sub Grabar_Cdx()
        If Len(strCveSatDes) > 200 Then
            strCveSatDes = Mid(strCveSatDes, 1, 200)
        End If
        If Len(strUniSatDes) > 200 Then
            strUniSatDes = Mid(strUniSatDes, 1, 200)
        End If
        If strStaSku = "1" Then
            strSkuX = ""
        End If
        Try
            If Len(strNol) > 24 Then
                strNol = Mid(strNol, 1, 24)
            End If
        Catch ex As Exception
        End Try
        Try
            Try
                strDatos = "INSERT INTO WebCdx VALUES (" & PreparaStr(strPtr) & "," & _
                    PreparaStr(strFolCta) & "," & _
                    PreparaStr(strFecOG) & "," & _
                    PreparaStr(strPlu) & "," & _
                    PreparaStr(strNol) & "," & _
                    PreparaStr(decCan) & "," & _
                    PreparaStr(decUni) & "," & _
                    PreparaStr(decUniNet) & "," & _
                    PreparaStr("PZA") & "," & _
                    PreparaStr(strRcd) & "," & _
                    PreparaStr(strCarX) & "," & _
                    PreparaStr(strStaSku) & "," & _
                    PreparaStr(strCveSat) & "," & _
                    PreparaStr(strUniSat) & "," & _
                    PreparaStr(strTabIva) & "," & _
                    PreparaStr(decPorcIva) & "," & _
                    PreparaStr(strCveSatDes) & "," & _
                    PreparaStr(strUniSatDes) & "," & _
                    PreparaStr(strSkuX) & "," & _
                    PreparaStr("0") & "," & PreparaStr(decUni2) & "," & _
                    PreparaStr(decDscUni) & ")"
                dapDatos.InsertCommand = New SqlCommand(strDatos, cnnBDWeb)
                Actualiza_datos()
                Exit Sub
            Catch ex As Exception
                Exit Sub
            End Try
        Finally
            dapDatos.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a promotion for folio strFolCta into WebPro, with the name cut to 8 characters;
    ''' Actualizar_Tablas later sums WebPro_Imp per folio into the account.
    ''' </summary>
    Private Sub Grabar_Prop()
        Try
            If Len(strNol) > 8 Then
                strNol = Mid(strNol, 1, 8)
            End If
        Catch ex As Exception
        End Try
        Try
            Try
                strDatos = "INSERT INTO WebPro VALUES (" & PreparaStr(strPtr) & "," & _
                    PreparaStr(strFolCta) & "," & _
                    PreparaStr(strFecOG) & "," & _
                    PreparaStr(strPlu) & "," & _
                    PreparaStr(strNol) & "," & _
                    PreparaStr(decPro) & "," & _
                    PreparaStr(strRcd) & ")"
                dapDatos.InsertCommand = New SqlCommand(strDatos, cnnBDWeb)
                Actualiza_datos()
                Exit Sub
            Catch ex As Exception
                Exit Sub
            End Try
        Finally
            dapDatos.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a discount for folio strFolCta into WebDsc, with the name cut to 8 characters.
    ''' </summary>
    Private Sub Grabar_Dsc()
        Try
            Try
                Try
                    If Len(strNol) > 8 Then
                        strNol = Mid(strNol, 1, 8)
                    End If
                Catch ex As Exception
                End Try
                strDatos = "INSERT INTO WebDsc VALUES (" & PreparaStr(strPtr) & "," & _
                    PreparaStr(strFolCta) & "," & _
                    PreparaStr(strFecOG) & "," & _
                    PreparaStr(strPlu) & "," & _
                    PreparaStr(strNol) & "," & _
                    PreparaStr(decDsc) & "," & _
                    PreparaStr(strRcd) & ")"
                dapDatos.InsertCommand = New SqlCommand(strDatos, cnnBDWeb)
                Actualiza_datos()
                Exit Sub
            Catch ex As Exception
                Exit Sub
            End Try
        Finally
            dapDatos.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a payment into WebPag with the method code from Leer_strMetPag. The lookup runs
    ''' first because it uses strDatos, which the insert text then replaces. vwPag later feeds these
    ''' rows to the method totals in Actualizar_Tablas.
    ''' </summary>
    Private Sub Grabar_Pag()
        Leer_strMetPag()
        Try
            If Len(strNol) > 8 Then
                strNol = Mid(strNol, 1, 8)
            End If
        Catch ex As Exception
        End Try
        Try
            Try
                strDatos = "INSERT INTO WebPag VALUES (" & PreparaStr(strPtr) & "," & _
                    PreparaStr(strFolCta) & "," & _
                    PreparaStr(strFecOG) & "," & _
                    PreparaStr(strPlu) & "," & _
                    PreparaStr(strNol) & "," & _
                    PreparaStr(decPag) & "," & _
                    PreparaStr(strRcd) & "," & _
                    PreparaStr(strMetPag) & ")"
                dapDatos.InsertCommand = New SqlCommand(strDatos, cnnBDWeb)
                Actualiza_datos()
                Exit Sub
            Catch ex As Exception
                Exit Sub
            End Try
        Finally
            dapDatos.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Sets strMetPag to column 1 of the WebTab row for PLU strPlu, or to 01 when there is no row
    ''' or the value cannot be read.
    ''' </summary>
    Private Sub Leer_strMetPag()
        strMetPag = "01"
        Try
            strDatos = "SELECT * FROM WebTab WHERE WebTab_Plu = " & PreparaStr(strPlu)
            cmdDatos = New SqlCommand(strDatos, cnnBDWeb)
            dapDatos.SelectCommand = New SqlCommand(strDatos, cnnBDWeb)
            DarDatos = cmdDatos.ExecuteReader
            If DarDatos.HasRows Then
                If DarDatos.Read Then
                    Try
                        strMetPag = DarDatos.GetString(1)
                    Catch ex As Exception
                        strMetPag = "01"
                    End Try
                End If
            End If
            Exit Sub
        Catch ex As Exception
            Exit Sub
        Finally
            cmdDatos.Dispose()
            dapDatos.Dispose()
            DarDatos.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A failure of the statement is written to the error log, and the caller carries on with
    ''' strLinea as it was.
    ''' </summary>
    Private Sub Actualiza_datos()
        ' Runs strDatos on cnnBDWeb, which must already be open.
        Try
            cmdDatos = New SqlCommand(strDatos, cnnBDWeb)
            cmdDatos.ExecuteNonQuery()
            Exit Sub
        Catch ex As Exception
            Dim strLin As String = strLinea
            strLinea = "VtaWeb: " & ex.Message
            Grabar_error()
            strLinea = strLin
            Exit Sub
        Finally
            cmdDatos.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the DELETE or TRUNCATE in strDatos on cnnBDWeb; unlike Actualiza_datos, a failure here
    ''' is not logged.
    ''' </summary>
    Private Sub Borrar_Tabla()
        Try
            dapDatos.DeleteCommand = New SqlCommand(strDatos, cnnBDWeb)
            cmdDatos = New SqlCommand(strDatos, cnnBDWeb)
            cmdDatos.ExecuteNonQuery()
            Exit Sub
        Catch ex As Exception
            Exit Sub
        Finally
            dapDatos.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Each of the four characters counts as its character code minus 48, so 0 to 9 count 0 to 9
    ''' and later characters continue upward. The four are weighted 64000, 1600, 40 and 1, so 0012
    ''' gives 1*40 + 2 = 42, written as 000042. A result longer than six digits makes the StrDup
    ''' count negative, the call fails and the folio becomes empty.
    ''' </summary>
    Private Sub Convertir_Base40_a_Base10()
        decP4 = Asc(Mid(strB40, 1, 1)) - 48
        decP3 = Asc(Mid(strB40, 2, 1)) - 48
        decP2 = Asc(Mid(strB40, 3, 1)) - 48
        decP1 = Asc(Mid(strB40, 4, 1)) - 48
        decB10 = decP1 * 1 + decP2 * 40 + decP3 * 1600 + decP4 * 64000
        strB10 = decB10
        Try
            strB10 = StrDup(6 - Len(strB10), "0") & strB10
        Catch ex As Exception
            strB10 = ""
        End Try
    End Sub

    ''' <summary>
    ''' Turns a value into a SQL literal. Blank or whitespace gives the bare word NULL. Anything
    ''' else has its single quotes doubled and outer spaces trimmed, and is then wrapped in quotes,
    ''' so AB'C with a trailing space becomes 'AB''C'. Decimal arguments arrive as text through
    ''' implicit conversion.
    ''' </summary>
    Private Function PreparaStr(ByVal strValor As String) As String
        If strValor.Trim = "" Then
            Return "NULL"
        Else
            strValor = Replace(strValor, "'", "''")
            Return "'" & strValor.Trim & "'"
        End If
    End Function

    ''' <summary>
    ''' Removes ORDERVta.QUE, then copies Order1.que from the Pos folder of the POS machine's c
    ''' share over the local ORDER1.QUE. A blank machine name or a failed copy is ignored, so
    ''' whatever local file is already there gets processed.
    ''' </summary>
    Private Sub Copiar_Venta()

        Try
            FileSystem.Kill(strOrderVta)
        Catch ex As Exception
        End Try

        If strSvrPos <> "" Then
            strFue = "\\" & strSvrPos & "\c\Pos\Order1.que"
            strDes = strOrder1
            Try
                FileSystem.FileCopy(strFue, strDes)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Empties all five web tables with TRUNCATE, whatever their dates.
    ''' </summary>
    Private Sub Borrar_Todo()
        cnnBDWeb.ConnectionString = strcnnBDWeb
        cnnBDWeb.Open()

        datFecBor = Now.AddDays(-intDias)
        strFecBorG = Format(datFecBor.Date, "yyyyMMdd")

        strDatos = "TRUNCATE TABLE WebCta "
        Borrar_Tabla()
        strDatos = "TRUNCATE TABLE WebCdx "
        Borrar_Tabla()
        strDatos = "TRUNCATE TABLE WebPro "
        Borrar_Tabla()
        strDatos = "TRUNCATE TABLE WebDsc "
        Borrar_Tabla()
        strDatos = "TRUNCATE TABLE WebPag "
        Borrar_Tabla()

        cnnBDWeb.Close()
        cnnBDWeb.Dispose()
    End Sub

    ''' <summary>
    ''' Opens and closes cnnBDWeb with strcnnBDWeb as a test and returns an empty string on success
    ''' or the exception text. When the connection is already open it returns an empty string
    ''' without testing.
    ''' </summary>
    Function PruebaConexion_BDWeb( _
            Optional ByVal UserName As String = "", _
            Optional ByVal Password As String = "", _
            Optional ByVal DataSource As String = "") _
    As String

        If cnnBDWeb.State <> ConnectionState.Open Then
            Try
                cnnBDWeb.ConnectionString = strcnnBDWeb
                cnnBDWeb.Open()
                Return ""
            Catch ex As Exception
                Return ex.Message
            Finally
                cnnBDWeb.Close()
                cnnBDWeb.Dispose()
            End Try
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Tests strcnnBDRfc by opening and closing cnnBDRfc, returning an empty string or the
    ''' exception text.
    ''' </summary>
    Function PruebaConexion_BDRfc( _
            Optional ByVal UserName As String = "", _
            Optional ByVal Password As String = "", _
            Optional ByVal DataSource As String = "") _
    As String

        If cnnBDWeb.State <> ConnectionState.Open Then
            Try
                cnnBDRfc.ConnectionString = strcnnBDRfc
                cnnBDRfc.Open()
                Return ""
            Catch ex As Exception
                Return ex.Message
            Finally
                cnnBDRfc.Close()
                cnnBDRfc.Dispose()
            End Try
        End If

        Return ""

    End Function

    ''' <summary>
    ''' The log is deleted and rewritten, so it holds only the latest message from strLinea. File
    ''' number 2 keeps it apart from file 1, which the queue readers may have open when
    ''' Actualiza_datos logs a failure.
    ''' </summary>
    Private Sub Grabar_error()
        Try
            Kill(strSvrErrorLog)
        Catch ex As Exception
        End Try
        FileOpen(2, strSvrErrorLog, OpenMode.Output)
        Try
            Print(2, strLinea)
        Catch ex As Exception
        End Try
        PrintLine(2)
        FileClose(2)
    End Sub

    ''' <summary>
    ''' Backup path: attaches yesterday's backup database. Only if that worked does it delete
    ''' yesterday's rows from the web tables, register accounts and transactions from the backup
    ''' views, and finish them with Actualizar_Tablas. Deleting first lets the day be loaded again
    ''' without duplicates, since these inserts do not check for existing rows.
    ''' </summary>
    Private Sub Proceso_registrarPdv()
        Instalar_VentaPdv()
        If bolError = False Then
            datFecO = Today.AddDays(-1)
            datFec = datFecO
            strFecOG = Format(datFecO.Date, "yyyyMMdd")
            Borrar_Tablas()
            Registrar_CuentasPdv()
            Registrar_TransaccionesPdv()
            Actualizar_Tablas()
        End If
    End Sub

    ''' <summary>
    ''' Copies BK plus yyyyMMdd plus .zip from the year folder of the backup directory into TrfRfc
    ''' and extracts it. It then attaches BDPdv plus yyyyMMdd from the _Data.mdf and _Log.ldf files
    ''' in the extracted BdPdv folder. Borrar_archivosPdv runs first to drop a database of the same
    ''' name and clear leftovers. Through Drop_BD it also sets strCnnBD, which the Pdv readers use
    ''' later.
    ''' </summary>
    Private Sub Instalar_VentaPdv()
        bolError = False

        modPathVenta = "C:\SierraBDBak\Pdv"

        strFechaBK = datFecha.Year & Format(datFecha.Month, "00") & Format(datFecha.Day, "00")
        strBKaaaammdd = "BK" & strFechaBK & ".zip"
        strFechaG = Format(datFecha.Date, "yyyyMMdd")
        Borrar_archivosPdv()

        Try
            strFue = modPathVenta & "\" & datFecha.Year & "\" & strBKaaaammdd
            strDes = mPathRfc & "\" & strBKaaaammdd
            FileSystem.FileCopy(strFue, strDes)
        Catch ex As Exception
            bolError = True
        End Try
        If bolError = False Then
            Descompacta_BkPdv()
        End If
        strPathPdv = mPathRfc & "\BdPdv"
        strBDPdv = "BDPdv" & strFechaBK
        strConecBD = "EXEC sp_attach_db '" & strBDPdv & "', '" & strPathPdv & "\" & strBDPdv & "_Data.mdf', '" & strPathPdv & "\" & strBDPdv & "_Log.ldf'"
        Adjuntar_BDPdv()
    End Sub

    ''' <summary>
    ''' Changes to the TrfRfc folder so the zip can be deleted by its bare name. It drops the backup
    ''' database for strFechaBK and deletes the extracted BdPdv and Reps folders with their
    ''' contents, ignoring failures of the deletes.
    ''' </summary>
    Private Sub Borrar_archivosPdv()
        FileSystem.ChDir(mstrPathRfc)
        strBKaaaammdd = "BK" & strFechaBK & ".zip"
        strConecBD = "DROP DATABASE BDPdv" & strFechaBK
        Drop_BD()

        Try
            FileSystem.Kill(strBKaaaammdd)
        Catch ex As Exception
        End Try
        Try
            Directory.Delete(mstrPathRfc & "\BdPdv", True)
        Catch ex As Exception
        End Try
        Try
            Directory.Delete(mstrPathRfc & "\Reps", True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs strConecBD against master, since SQL Server does not drop a database the connection is
    ''' using; a failure, such as no database of that name, is ignored.
    ''' </summary>
    Private Sub Drop_BD()
        Asignar_conexionPdv()
        cnnBD.ConnectionString = strCnnBDm
        Try
            cnnBD.Open()
            cmdDatos.Connection = cnnBD
            cmdDatos.CommandText = strConecBD
            cmdDatos.ExecuteNonQuery()
        Catch ex As Exception
        Finally
            cmdDatos.Dispose()
        End Try
        cnnBD.Close()
        cnnBD.Dispose()
    End Sub

    ''' <summary>
    ''' Builds the connection strings for the backup database of strFechaBK and for master, both on
    ''' server modSvrSql.
    ''' </summary>
    Private Sub Asignar_conexionPdv()
        strBDPdv = "BDPdv" & strFechaBK
        strCnnBD = "Data Source=" & modSvrSql & ";User ID=sa;Password=" & modPswSql & ";Initial Catalog=" & strBDPdv & ";POOLING=FALSE"
        strCnnBDm = "Data Source=" & modSvrSql & ";User ID=sa;Password=" & modPswSql & ";Initial Catalog=master"
    End Sub

    ''' <summary>
    ''' Runs the sp_attach_db statement on master; a failure sets bolError, so no rows are
    ''' registered from the backup.
    ''' </summary>
    Private Sub Adjuntar_BDPdv()
        cnnBD.ConnectionString = strCnnBDm
        Try
            cnnBD.Open()
            cmdDatos.Connection = cnnBD
            cmdDatos.CommandText = strConecBD
            cmdDatos.ExecuteNonQuery()
        Catch ex As Exception
            bolError = True
        Finally
            cmdDatos.Dispose()
        End Try
        cnnBD.Close()
        cnnBD.Dispose()
    End Sub

    ''' <summary>
    ''' Extracts every entry of the copied zip into TrfRfc; a failure sets bolError, and the archive
    ''' is closed either way.
    ''' </summary>
    Private Sub Descompacta_BkPdv()

        FileSystem.ChDir(mPathRfc)
        Try
            strZip = mPathRfc & "\" & strBKaaaammdd
            ZipForge1.FileName = strZip
            ZipForge1.OpenArchive(FileMode.Open)
            ZipForge1.BaseDir = mPathRfc
            ZipForge1.ExtractFiles("*.*")
        Catch ex As Exception
            bolError = True
        Finally
            ZipForge1.CloseArchive()
        End Try
    End Sub

    ''' <summary>
    ''' Reads column 21 of PdvPrm row 0001 in the backup database into datFecO, falling back to
    ''' today when it cannot be read; the same query also fills davPdv.
    ''' </summary>
    Private Sub Leer_FechaPdv()
        Try
            cnnBDPdv.ConnectionString = strCnnBD
            cnnBDPdv.Open()
            strPdv = "SELECT * FROM PdvPrm WHERE PdvPrm_Cve = " & PreparaStr("0001")
            cmdPdv = New SqlCommand(strPdv, cnnBDPdv)
            dapPdv.SelectCommand = New SqlCommand(strPdv, cnnBDPdv)
            dasPdv = New DataSet()
            dapPdv.Fill(dasPdv, "tabPdv")
            DarPdv = cmdPdv.ExecuteReader
            If DarPdv.HasRows Then
                davPdv = New DataView
                davPdv = dasPdv.Tables("tabPdv").DefaultView
                If DarPdv.Read Then
                    Try
                        datFecO = DarPdv.GetDateTime(21)
                    Catch ex As Exception
                        datFecO = Now.Date
                    End Try
                End If
            End If
            Exit Sub
        Catch ex As Exception
            Exit Sub
        Finally
            cmdPdv.Dispose()
            dapPdv.Dispose()
            DarPdv.Close()
            cnnBDPdv.Close()
            cnnBDPdv.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Writes one WebCta row per vwCta row of the backup database, with the register key padded to
    ''' five digits and the folio to six, so 42 becomes 000042. The original subtotal is stored with
    ''' its IVA, so 100 plus 16 gives 116, and decPorDsc is the discount over that amount. Rows
    ''' without a positive subtotal are skipped. Actualizar_Tablas later rewrites the net, total and
    ''' gross written here.
    ''' </summary>
    Private Sub Registrar_CuentasPdv()
        Leer_Cuentas()

        For intJ = 0 To davPdv.Count - 1
            Try
                strPtr = davPdv.Item(intJ).Item("aCon").ToString.Trim
            Catch ex As Exception
                strPtr = "0"
            End Try
            strPtr = StrDup(5 - Len(strPtr), "0") & strPtr
            Try
                strFol = davPdv.Item(intJ).Item("aFol").ToString.Trim
            Catch ex As Exception
                strFol = ""
            End Try
            strFol = StrDup(6 - Len(strFol), "0") & strFol
            Try
                datFecO = davPdv.Item(intJ).Item("aFec")
            Catch ex As Exception
                datFecO = Now.Date
            End Try
            strFecOG = Format(datFecO.Date, "yyyyMMdd")
            Try
                decSub = davPdv.Item(intJ).Item("aSub")
            Catch ex As Exception
                decSub = 0
            End Try
            Try
                decDsc = davPdv.Item(intJ).Item("a94")
            Catch ex As Exception
                decDsc = 0
            End Try
            Try
                decIva = davPdv.Item(intJ).Item("aIva")
            Catch ex As Exception
                decIva = 0
            End Try
            Try
                decPro = davPdv.Item(intJ).Item("aPro")
            Catch ex As Exception
                decPro = 0
            End Try
            Try
                decCam = davPdv.Item(intJ).Item("aCam")
            Catch ex As Exception
                decCam = 0
            End Try
            Try
                strLoc = davPdv.Item(intJ).Item("aLoc").ToString.Trim
            Catch ex As Exception
                strLoc = "1"
            End Try
            decSub2 = decSub + decIva
            decDsc2 = decDsc
            If decSub2 > 0 Then
                decPorDsc = decDsc2 / decSub2
            Else
                decPorDsc = 0
            End If
            If decSub > 0 Then
                Grabar_Cta()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads all vwCta rows of the backup database into davPdv through strCnnBD, opening and
    ''' disposing cnnBDPdv around the fill.
    ''' </summary>
    Private Sub Leer_Cuentas()
        Try
            cnnBDPdv.ConnectionString = strCnnBD
            cnnBDPdv.Open()
            strPdv = "SELECT * FROM vwCta "
            dapPdv.SelectCommand = New SqlCommand(strPdv, cnnBDPdv)
            dasPdv = New DataSet()
            dapPdv.Fill(dasPdv, "tabPdv")
            datPdv = dasPdv.Tables("tabPdv")
            If dasPdv IsNot Nothing Then
                davPdv = New DataView
                davPdv = dasPdv.Tables("tabPdv").DefaultView
            End If
            Exit Sub
        Catch ex As Exception
            Exit Sub
        Finally
            dapPdv.Dispose()
            dasPdv.Dispose()
            cnnBDPdv.Close()
            cnnBDPdv.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Two passes over the backup database. vwPag rows with a positive amount become a discount
    ''' when the PLU starts with 94, otherwise a payment, plus a promotion when aPro is positive.
    ''' vwCdx rows become PLU-priced items, with catalog keys, descriptions and IVA rate looked up
    ''' as on the queue path. Items whose net unit price is not positive are skipped.
    ''' </summary>
    Private Sub Registrar_TransaccionesPdv()
        strPdv = "SELECT * FROM vwPag "
        Leer_TransaccionesPdv()

        For intJ = 0 To davPdv.Count - 1
            Try
                strPtr = davPdv.Item(intJ).Item("aPtr").ToString.Trim
            Catch ex As Exception
                strPtr = "0"
            End Try
            strPtr = StrDup(5 - Len(strPtr), "0") & strPtr
            Try
                ' aFolTxt is the folio as text, which links the row to the WebCta account written
                ' by Registrar_CuentasPdv.
                strFolCta = davPdv.Item(intJ).Item("aFolTxt").ToString.Trim
            Catch ex As Exception
                strFolCta = ""
            End Try
            strFol = StrDup(6 - Len(strFol), "0") & strFol
            Try
                datFecO = davPdv.Item(intJ).Item("aFec")
            Catch ex As Exception
                datFecO = Now.Date
            End Try
            strFecOG = Format(datFecO.Date, "yyyyMMdd")
            Try
                strPlu = davPdv.Item(intJ).Item("aPlu").ToString.Trim
            Catch ex As Exception
                strPlu = ""
            End Try
            Try
                strNol = davPdv.Item(intJ).Item("aNomL").ToString.Trim
            Catch ex As Exception
                strNol = ""
            End Try
            Try
                decPag = davPdv.Item(intJ).Item("aImp")
            Catch ex As Exception
                decPag = 0
            End Try
            Try
                decPro = davPdv.Item(intJ).Item("aPro")
            Catch ex As Exception
                decPro = 0
            End Try
            Try
                strRcd = davPdv.Item(intJ).Item("aCon").ToString.Trim
            Catch ex As Exception
                strRcd = "0"
            End Try
            strRcd = StrDup(5 - Len(strRcd), "0") & strRcd
            If decPag > 0 Then
                Leer_strMetPag()
                Select Case Mid(strPlu, 1, 2)
                    Case "94"
                        decDsc = decPag
                        Grabar_Dsc()
                    Case Else
                        Grabar_Pag()
                        If decPro > 0 Then
                            Grabar_Prop()
                        End If
                End Select
            End If
        Next
        strPdv = "SELECT * FROM vwCdx "
        Leer_TransaccionesPdv()

        For intJ = 0 To davPdv.Count - 1
            Try
                strPtr = davPdv.Item(intJ).Item("aPtr").ToString.Trim
            Catch ex As Exception
                strPtr = "0"
            End Try
            strPtr = StrDup(5 - Len(strPtr), "0") & strPtr
            Try
                strFolCta = davPdv.Item(intJ).Item("aFolTxt").ToString.Trim
            Catch ex As Exception
                strFolCta = ""
            End Try
            strFol = StrDup(6 - Len(strFol), "0") & strFol
            Try
                datFecO = davPdv.Item(intJ).Item("aFec")
            Catch ex As Exception
                datFecO = Now.Date
            End Try
            strFecOG = Format(datFecO.Date, "yyyyMMdd")
            Try
                strPlu = davPdv.Item(intJ).Item("aPlu").ToString.Trim
            Catch ex As Exception
                strPlu = ""
            End Try
            Try
                strNol = davPdv.Item(intJ).Item("aNomPluL").ToString.Trim
            Catch ex As Exception
                strNol = ""
            End Try
            Try
                decCan = davPdv.Item(intJ).Item("aCan")
            Catch ex As Exception
                decCan = 0
            End Try
            Try
                decUni = davPdv.Item(intJ).Item("aUni")
            Catch ex As Exception
                decUni = 0
            End Try
            Try
                strRcd = davPdv.Item(intJ).Item("aCve").ToString.Trim
            Catch ex As Exception
                strRcd = ""
            End Try
            strRcd = StrDup(5 - Len(strRcd), "0") & strRcd
            strCarX = ""
            ' PLU pricing: Grabar_Cdx stores a null SKU and no strCarX text for these items.
            strStaSku = "1"
            Try
                strTabIva = davPdv.Item(intJ).Item("aTabIva").ToString.Trim
            Catch ex As Exception
                strTabIva = ""
            End Try

            strSku = "SELECT * FROM RfcPlu WHERE RfcPlu_Cve = " & PreparaStr(strPlu)
            Leer_Sku()
            strSku = "SELECT * FROM RfcCatSat WHERE RfcCatSat_Cve = " & PreparaStr(strCveSat)
            Leer_Des()
            strCveSatDes = strDes
            strSku = "SELECT * FROM RfcUniSat WHERE RfcUniSat_Cve = " & PreparaStr(strUniSat)
            Leer_Des()
            strUniSatDes = strDes
            If strTabIva = "" Then
                strTabIva = "0"
            End If
            Leer_Iva()
            Try
                strSkuX = davPdv.Item(intJ).Item("aSku").ToString.Trim
            Catch ex As Exception
                strSkuX = ""
            End Try
            ' Leer_Fol finds the account written by Registrar_CuentasPdv and sets decPorDsc; a
            ' missing account leaves it 0, so the unit price is only stripped of IVA.
            strDatos = "SELECT * FROM WebCta WHERE WebCta_Fol = " & PreparaStr(strFolCta)
            Leer_Fol()
            If strIvaInc = "1" Then
                decUniNet = decUni / (1 + (decPorIva / 100))
                decUniSiv = decUniNet
                decUniNet = decUniNet * (1 - decPorDsc)
                decDscUni = (decUniSiv - decUniNet) * decCan
            Else
                decUniNet = decUni
                decUniSiv = decUni
                decUniNet = decUniNet * (1 - decPorDsc)
                decDscUni = (decUniSiv - decUniNet) * decCan
            End If
            decUniNet = Math.Round(decUniNet, 4)
            decUniSiv = Math.Round(decUniSiv, 4)
            decDscUni = Math.Round(decDscUni, 4)
            If decUniNet > 0 Then
                Grabar_Cdx()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs the query the caller left in strPdv on the backup database and replaces davPdv with the
    ''' result; on failure davPdv keeps the previous rows.
    ''' </summary>
    Private Sub Leer_TransaccionesPdv()
        Try
            cnnBDPdv.ConnectionString = strCnnBD
            cnnBDPdv.Open()
            dapPdv.SelectCommand = New SqlCommand(strPdv, cnnBDPdv)
            dasPdv = New DataSet()
            dapPdv.Fill(dasPdv, "tabPdv")
            datPdv = dasPdv.Tables("tabPdv")
            If dasPdv IsNot Nothing Then
                davPdv = New DataView
                davPdv = dasPdv.Tables("tabPdv").DefaultView
            End If
            Exit Sub
        Catch ex As Exception
            Exit Sub
        Finally
            dapPdv.Dispose()
            dasPdv.Dispose()
            cnnBDPdv.Close()
            cnnBDPdv.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the flag string from column 43 of RfcParametros row 0001. A value that cannot be read
    ''' becomes 100 zeros, so every flag is off. Without a row, mVecRfc stays unset and the flag
    ''' tests in Main and Registrar_Cuentas do not match 1.
    ''' </summary>
    Private Sub Leer_Parametros()
        Try
            cnnBDRfc.ConnectionString = strcnnBDRfc
            cnnBDRfc.Open()
            strDatos = "SELECT * FROM RfcParametros WHERE RfcParametros_ClaveParametros = " & PreparaStr("0001")
            cmdDatos = New SqlCommand(strDatos, cnnBDRfc)
            dapDatos.SelectCommand = New SqlCommand(strDatos, cnnBDRfc)
            DarDatos = cmdDatos.ExecuteReader
            If DarDatos.HasRows Then
                If DarDatos.Read Then
                    Try
                        mVecRfc = DarDatos.GetString(43).Trim
                    Catch ex As Exception
                        mVecRfc = StrDup(100, "0")
                    End Try
                End If
            End If
            Exit Sub
        Catch ex As Exception
            Exit Sub
        Finally
            cmdDatos.Dispose()
            dapDatos.Dispose()
            DarDatos.Close()
            cnnBDRfc.Close()
            cnnBDRfc.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the rows dated datFecO, yesterday on the backup path, from the five web tables; both
    ''' bounds are the same day, so only that date is removed.
    ''' </summary>
    Private Sub Borrar_Tablas()
        strFec1G = Format(datFecO.Date, "yyyyMMdd")
        strFec2G = Format(datFecO.Date, "yyyyMMdd")

        strDatos = "DELETE WebCta WHERE WebCta_Fec >= " & PreparaStr(strFec1G) & " AND WebCta_Fec <= " & PreparaStr(strFec2G)
        Borrar_Tabla()
        strDatos = "DELETE WebCdx WHERE WebCdx_Fec >= " & PreparaStr(strFec1G) & " AND WebCdx_Fec <= " & PreparaStr(strFec2G)
        Borrar_Tabla()
        strDatos = "DELETE WebPro WHERE WebPro_Fec >= " & PreparaStr(strFec1G) & " AND WebPro_Fec <= " & PreparaStr(strFec2G)
        Borrar_Tabla()
        strDatos = "DELETE WebDsc WHERE WebDsc_Fec >= " & PreparaStr(strFec1G) & " AND WebDsc_Fec <= " & PreparaStr(strFec2G)
        Borrar_Tabla()
        strDatos = "DELETE WebPag WHERE WebPag_Fec >= " & PreparaStr(strFec1G) & " AND WebPag_Fec <= " & PreparaStr(strFec2G)
        Borrar_Tabla()
    End Sub

End Module
