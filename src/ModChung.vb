Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography

''' <summary>
''' Shared launcher state and helpers; KhoiTaoDuLieu must run first, because CheckBanMoi and
''' IsMayChu query through duLieuLamViec_ and download through clsFileServer, both of which
''' KhoiTaoDuLieu configures.
''' </summary>
Module ModChung
    ''' <summary>
    ''' File-transfer client used by the client branch of CheckBanMoi; its ConnectString and IdMay
    ''' are assigned only at the end of KhoiTaoDuLieu.
    ''' </summary>
    Public clsFileServer As New clsServerFileTranfer
    Public Build As String = ""
    ''' <summary>
    ''' Cache for IsMayChu: -1 means not yet queried, 0 means not the server, and any other value
    ''' means server.
    ''' </summary>
    Private _IsServer As Integer = -1
    Public mIni_ As New clsIniFile

    Public duLieuLamViec_ As New ConnectData("", "", "", "")
    ''' <summary>
    ''' Overwritten on every MaHoa/GiaiMa call with the 8-byte DES key derived from that call's
    ''' mKey, so it always holds the key of the most recent call.
    ''' </summary>
    Private key() As Byte = {}
    ''' <summary>
    ''' DES uses an 8-byte block, so the IV passed to CreateEncryptor/CreateDecryptor must be
    ''' exactly 8 bytes; both directions share it.
    ''' </summary>
    Private ReadOnly IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
#Region "Cập nhật cấu trúc CSDL"

    ''' <summary>
    ''' Creates the version table only when Object_ID finds no such table, so repeated calls leave
    ''' an existing table and its rows untouched.
    ''' </summary>
    Sub CapNhatCauTruc()
        Dim xSQL = <SQL>
If Object_ID('tbl_his_ver') Is Null
Begin
    Create Table tbl_his_ver
    (
        mKey nVarchar(250) Not Null Primary Key,
        mValue nVarchar(Max)
    )
End
                              </SQL>
        duLieuLamViec_.ThucThiSQL(xSQL.Value)
    End Sub

#End Region

    Private Function ChuanVerSoSanh(ByVal s As String) As String
        Dim sArr() = s.Split(".")
        Return String.Format("{0:000000}.{1:000000}.{2:000000}.{3:000000}", CInt(sArr(0)), CInt(sArr(1)), CInt(sArr(2)), CInt(sArr(3)))
    End Function
    ''' <summary>
    ''' Accepts only a bare file name: empty, invalid characters (which include path separators),
    ''' "." and ".." are rejected, as is anything GetFileName would shorten; this keeps the file
    ''' built from sDuongDan plus the name inside the application folder.
    ''' </summary>
    Private Function LaTenFileHopLe(ByVal sName As String) As Boolean
        If String.IsNullOrEmpty(sName) Then Return False
        If sName.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then Return False
        If sName = "." OrElse sName = ".." Then Return False
        Return IO.Path.GetFileName(sName) = sName
    End Function
    ''' <summary>
    ''' Role comes from IsMayChu; the server branch publishes its own versions and gzip copies, and
    ''' the client branch pulls differing files back. Either way the method ends by starting
    ''' LrMain.exe and ending this process.
    ''' </summary>
    Public Sub CheckBanMoi()
        Dim _Check As New clsVerInfor
        Dim sDuongDan As String = My.Application.Info.DirectoryPath
        ' Folder name is day, month, two-digit year, hour and minute, so runs within the same
        ' minute share one ZipTemp subfolder.
        Dim svPath = String.Format(My.Application.Info.DirectoryPath & "\ZipTemp\{0:ddMMyyHHmm}", Date.Now)
        ' Only the first row is read; the server branch writes its record into this single row
        ' under mKey "VerInfor".
        Dim odt = duLieuLamViec_.LayBangDL("Select Top 1 * From tbl_his_ver")
        If IsMayChu() Then
            ShowStatus("Kiểm tra phiên bản ...")
            If odt.Rows.Count > 0 Then _Check = JsonConvert(odt.Rows(0).Item("mValue").ToString)
            ShowStatus("Đọc thông tin ...")
            ' Counts every file in the folder, not only dll/exe, because LoadAllDll starts one
            ' worker per file and each worker flags its own slot in arrDone.
            Dim iLenFile As Integer = (IO.Directory.GetFiles(My.Application.Info.DirectoryPath)).Length
            Dim obj2 As New clsVerInfor
            Dim arrDone(iLenFile - 1) As Boolean
            For Each p In arrDone : p = False : Next
            LoadAllDll(arrDone, obj2, svPath)
            ' Polls every 200 ms until every slot in arrDone is True, showing progress as finished
            ' count over total.
            Do
                Dim iConLai = (From p In arrDone Where p = False Select p).Count
                If iConLai = 0 Then Exit Do
                ShowStatus("Lấy thông tin Dll [" & iLenFile - iConLai & "/" & iLenFile & "]")
                Threading.Thread.Sleep(200)
            Loop
            Dim bTonTai As Boolean = False
            ' Stops at the first scanned file that is missing from the stored record or whose
            ' padded version differs; a file listed in the record but no longer on disk does not
            ' trigger a republish.
            For Each f In obj2.ListFile
                Dim sSV = (From p In _Check.ListFile Where p.Name = f.Name Select p).FirstOrDefault()
                Dim iVerSV = ChuanVerSoSanh(f.Ver)
                Dim iVerSC = If(sSV Is Nothing, ChuanVerSoSanh("0.0.0.0"), ChuanVerSoSanh(sSV.Ver))
                If sSV Is Nothing OrElse iVerSC <> iVerSV Then
                    bTonTai = True
                    Exit For
                End If
            Next
            If bTonTai Then
                ' On an empty table the single "VerInfor" row is created here before its value is
                ' filled.
                If odt.Rows.Count = 0 Then
                    odt.Rows.Add(odt.NewRow)
                    odt.Rows(0)("mKey") = "VerInfor"
                End If
                odt.Rows(0)("mValue") = JsonCreate(obj2)
                ' Passes the edited table back together with the same select it was loaded from.
                duLieuLamViec_.CNDLServer(odt, "Select * From tbl_his_ver")
                If Not IO.Directory.Exists(svPath) Then IO.Directory.CreateDirectory(svPath)
                ' Every scanned file is recompressed, not only the changed ones; each archive is
                ' named file name plus ".gz", the name the client rebuilds from ServerPath.
                For Each f In obj2.ListFile
                    ShowStatus("Nén file " & f.Name & " ...")
                    Zip1File(f.Path & "\" & f.Name, svPath & "\" & f.Name & ".gz")
                Next
            End If
        Else
            ShowStatus("Thoát phần mềm đang chạy ...")
            ' Repeats the forced kill every 200 ms until no LrMain process remains, so the files
            ' it loads can be overwritten.
            Do
                Dim xLst() = Process.GetProcessesByName("LrMain")
                If xLst.Length = 0 Then Exit Do
                Shell("taskkill /F /IM LrMain.exe", AppWinStyle.Hide)
                Threading.Thread.Sleep(200)
            Loop
            ShowStatus("Lấy thông tin phiên bản ...")
            If odt.Rows.Count > 0 Then _Check = JsonConvert(odt.Rows(0).Item("mValue").ToString)
            ShowStatus("Đọc thông tin ...")
            Dim iLenFile As Integer = (IO.Directory.GetFiles(My.Application.Info.DirectoryPath)).Length
            Dim arrDone(iLenFile - 1) As Boolean
            For Each p In arrDone : p = False : Next
            Dim obj2 As New clsVerInfor
            LoadAllDll(arrDone, obj2, svPath)
            Do
                Try
                    Dim iConLai = (From p In arrDone Where p = False Select p).Count
                    If iConLai = 0 Then Exit Do
                    ShowStatus("Lấy thông tin Dll [" & iLenFile - iConLai & "/" & iLenFile & "]")
                    Threading.Thread.Sleep(200)
                Catch ex As Exception

                End Try
            Loop
            Dim bVer As Boolean = False
            ' Walks the server's record, not the local scan, so local files absent from the record
            ' are left alone; the two excluded name patterns and any name that is not a bare file
            ' name are skipped.
            For Each f In _Check.ListFile
                If f.Name.ToLower Like "*TORVERO.exe*".ToLower Then Continue For
                If f.Name.ToLower Like "*Norrodor-His.exe*".ToLower Then Continue For
                If Not LaTenFileHopLe(f.Name) Then Continue For
                Dim sSV = (From p In obj2.ListFile Where p.Name = f.Name Select p).FirstOrDefault()
                Dim iVerSV = ChuanVerSoSanh(f.Ver)
                Dim iVerSC = If(sSV Is Nothing, ChuanVerSoSanh("0.0.0.0"), ChuanVerSoSanh(sSV.Ver))
                If sSV Is Nothing OrElse iVerSC <> iVerSV Then
                    ShowStatus("Download file " & f.Name & " từ máy chủ ...")
                    If Not IO.Directory.Exists(svPath) Then IO.Directory.CreateDirectory(svPath)
                    Dim pathFileGoc = sDuongDan & "\" & f.Name
                    Dim pathFileGz As String = svPath & "\" & f.Name & ".gz"
                    Dim pathFileSv As String = f.ServerPath & "\" & f.Name & ".gz"
                    ' When GetFile returns Nothing the file is left as it is, but bVer is still
                    ' set.
                    Dim buff As Byte() = clsFileServer.GetFile(pathFileSv, 0, -1)
                    If Not buff Is Nothing Then
                        IO.File.WriteAllBytes(pathFileGz, buff)
                        If IO.File.Exists(pathFileGz) Then
                            ' UnZip1File truncates and rewrites the existing file at pathFileGoc.
                            UnZip1File(pathFileGz, pathFileGoc)
                        End If
                    End If
                    bVer = True
                End If
            Next
            ' Second pass re-downloads the four named DLLs whenever they appear in the record,
            ' whatever their versions; the name test lowercases both sides, so it is
            ' case-insensitive.
            For Each f In _Check.ListFile
                If f.Name.ToLower Like "*TORVERO.exe*".ToLower Then Continue For
                If f.Name.ToLower Like "*Norrodor-His.exe*".ToLower Then Continue For
                Dim sSV = (From p In obj2.ListFile Where p.Name = f.Name Select p).FirstOrDefault()
                If f.Name.ToLower = "lrstructures.dll".ToLower OrElse f.Name.ToLower = "lrmessages.dll".ToLower OrElse f.Name.ToLower = "LrThietLap.dll".ToLower OrElse f.Name.ToLower = "LrBilingual.dll".ToLower Then
                    ShowStatus("Download file " & f.Name & " từ máy chủ ...")
                    If Not IO.Directory.Exists(svPath) Then IO.Directory.CreateDirectory(svPath)
                    Dim pathFileGoc = sDuongDan & "\" & f.Name
                    Dim pathFileGz As String = svPath & "\" & f.Name & ".gz"
                    Dim pathFileSv As String = f.ServerPath & "\" & f.Name & ".gz"
                    Dim buff As Byte() = clsFileServer.GetFile(pathFileSv, 0, -1)
                    If Not buff Is Nothing Then
                        IO.File.WriteAllBytes(pathFileGz, buff)
                        If IO.File.Exists(pathFileGz) Then
                            UnZip1File(pathFileGz, pathFileGoc)
                        End If
                    End If
                    bVer = True
                End If
            Next
        End If
        ' Both branches end here; the one-second pause lets the status text stay visible before
        ' LrMain.exe starts.
        ShowStatus("Khởi động chương trình ...")
        Threading.Thread.Sleep(1000)
        Process.Start(sDuongDan & "\LrMain.exe")
        End
    End Sub
    ''' <summary>
    ''' Starts one BackgroundWorker per file in the application folder and returns without waiting;
    ''' callers poll ListChay. Index i follows GetFiles order, so ListChay must be sized from the
    ''' same listing.
    ''' </summary>
    Public Sub LoadAllDll(ListChay() As Boolean, obj2 As clsVerInfor, ByVal svPath As String)
        Dim i As Integer = 0
        For Each p In IO.Directory.GetFiles(My.Application.Info.DirectoryPath)
            Dim bk = New System.ComponentModel.BackgroundWorker
            ' The load is attempted up to three times; a third failure is swallowed without
            ' marking the slot.
            AddHandler bk.DoWork, Sub(sender, e)
                                      Try
                                          Dim xObj = e.Argument
                                          LoadADll(xObj(0), xObj(1), xObj(2), xObj(3), xObj(4))
                                      Catch ex As Exception
                                          Try
                                              Dim xObj = e.Argument
                                              LoadADll(xObj(0), xObj(1), xObj(2), xObj(3), xObj(4))
                                          Catch ex2 As Exception
                                              Try
                                                  Dim xObj = e.Argument
                                                  LoadADll(xObj(0), xObj(1), xObj(2), xObj(3), xObj(4))
                                              Catch ex3 As Exception

                                              End Try
                                          End Try
                                      End Try
                                  End Sub
            ' The argument array order must match LoadADll's parameters; i is copied into the
            ' array at this call, so each worker receives its own index.
            bk.RunWorkerAsync(New Object() {obj2, i, ListChay, p, svPath})
            i = i + 1
        Next
    End Sub
    ''' <summary>
    ''' Marks slot i done in every path that reaches the inner code; only .dll and .exe files that
    ''' load as assemblies are added, and the extension test is case-sensitive, so ".DLL" is
    ''' skipped.
    ''' </summary>
    Public Sub LoadADll(obj As clsVerInfor, i As Integer, ListChay() As Boolean, filePath As String, ByVal svPath As String)
        Try
            Dim fileInfor As New IO.FileInfo(filePath)
            If fileInfor.Extension = ".dll" OrElse fileInfor.Extension = ".exe" Then
                Try
                    Dim ff As New FileInfor(fileInfor.Name, fileInfor.Directory.FullName, svPath)
                    ' GetAssemblyName throws for files that are not managed assemblies;
                    ' Version.ToString yields four parts, the form ChuanVerSoSanh expects.
                    ff.Ver = Reflection.AssemblyName.GetAssemblyName(filePath).Version.ToString
                    ' Workers run concurrently and add to the same ListFile, so each add is
                    ' serialized on obj.
                    SyncLock obj
                        obj.ListFile.Add(ff)
                    End SyncLock
                    ListChay(i) = True
                Catch ex As Exception
                    ListChay(i) = True
                End Try
            Else
                ListChay(i) = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A bare name is resolved against the application folder, and the destination defaults to the
    ''' source plus ".gz"; the source is copied through the gzip stream in 2048-byte chunks.
    ''' </summary>
    Public Sub Zip1File(_sPathFile As String, Optional _sDesFile As String = "")
        If Not _sPathFile.Contains("\") AndAlso Not _sPathFile.Contains("/") Then
            _sPathFile = My.Application.Info.DirectoryPath & "\" & _sPathFile
        End If
        Dim sourceFile As IO.FileStream = IO.File.OpenRead(_sPathFile)
        If String.IsNullOrEmpty(_sDesFile) Then
            _sDesFile = _sPathFile & ".gz"
        End If
        Dim DestinationFile As IO.FileStream = IO.File.Create(_sDesFile)
        Dim SourceBytes() As Byte
        Dim CompressBytes As IO.Compression.GZipStream = New IO.Compression.GZipStream(DestinationFile, IO.Compression.CompressionMode.Compress)
        ReDim SourceBytes(2047)
        Dim intreadByte As Integer
        intreadByte = sourceFile.Read(SourceBytes, 0, SourceBytes.Length)
        Do While (intreadByte <> 0)
            'Thực hiện quá trình nén dữ liệu
            CompressBytes.Write(SourceBytes, 0, intreadByte)
            intreadByte = sourceFile.Read(SourceBytes, 0, SourceBytes.Length)
        Loop
        sourceFile.Close()
        ' The gzip stream is closed before its underlying file so it can write its final
        ' compressed block and trailer.
        CompressBytes.Close()
        DestinationFile.Close()
    End Sub

    ''' <summary>
    ''' Decompresses one byte at a time into _sDesFile, which File.Create truncates if it exists; a
    ''' bare source name is resolved against the application folder.
    ''' </summary>
    Public Sub UnZip1File(_sPathFile As String, _sDesFile As String)
        If Not _sPathFile.Contains("\") AndAlso Not _sPathFile.Contains("/") Then
            _sPathFile = My.Application.Info.DirectoryPath & "\" & _sPathFile
        End If
        Using sourceFile As IO.FileStream = IO.File.OpenRead(_sPathFile), _oSoureExtract As IO.FileStream = IO.File.Create(_sDesFile)
            Dim _oGZipSteamTranfer As IO.Compression.GZipStream = New IO.Compression.GZipStream(sourceFile, System.IO.Compression.CompressionMode.Decompress)
            Dim _iExtractData As Integer
            Do
                _iExtractData = _oGZipSteamTranfer.ReadByte
                If _iExtractData = -1 Then Exit Do
                _oSoureExtract.WriteByte(CType(_iExtractData, Byte))
            Loop
            _oGZipSteamTranfer.Close()
            sourceFile.Close()
            _oSoureExtract.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Reuses the open frmLaucher or creates one; the explicit Refresh calls repaint immediately
    ''' because callers keep the UI thread busy with Sleep loops.
    ''' </summary>
    Public Sub ShowStatus(Content As String, Optional Title As String = "PHẦN MỀM QUẢN LÝ BỆNH VIỆN", Optional Status As String = "")
        Dim mfr As frmLaucher = My.Application.OpenForms("frmLaucher")
        If mfr Is Nothing Then mfr = New frmLaucher
        mfr.lblTitle.Text = Title
        mfr.lblStatus.Text = Content
        mfr.lblStatus1.Text = Status
        mfr.lblTitle.Refresh()
        mfr.lblStatus.Refresh()
        mfr.lblStatus1.Refresh()
        mfr.Show()
        mfr.Refresh()
    End Sub
    ''' <summary>
    ''' One folder per day and one file per hour; text is appended as given, with no separator or
    ''' newline added.
    ''' </summary>
    Public Sub SaveLog(p1 As String)
        Dim svPath = My.Application.Info.DirectoryPath & "/Log/" & Now.ToString("ddMMyy")
        If Not IO.Directory.Exists(svPath) Then IO.Directory.CreateDirectory(svPath)
        IO.File.AppendAllText(svPath & "\" & Now.ToString("HH") & "_SRV_ERR.txt", p1)
    End Sub
    ''' <summary>
    ''' A machine counts as server when sp_ismaychu returns any row; the answer is cached in
    ''' _IsServer, and any error is cached as "not server".
    ''' </summary>
    Public Function IsMayChu() As Boolean
        If _IsServer > -1 Then Return _IsServer <> 0
        Try
            Dim odt = duLieuLamViec_.StoredToDatatable("sp_ismaychu")
            ' In VB True converts to -1, so multiplying by -1 stores 1 for server and 0 otherwise.
            _IsServer = (odt.Rows.Count > 0) * -1
            Return odt.Rows.Count > 0
        Catch ex As Exception
            _IsServer = 0
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the JSON by hand, writing every public field of each FileInfor as a string via
    ''' reflection; only backslashes are escaped, and a field holding Nothing would throw on
    ''' ToString.
    ''' </summary>
    Public Function JsonCreate(o As clsVerInfor) As String
        Dim s As String = "{""ListFile"":["
        Dim s2 As String = ""
        For Each p In o.ListFile
            s2 &= If(String.IsNullOrEmpty(s2), "", ",") & "{"
            Dim k As String = ""
            Dim arr = p.GetType().GetFields()
            For Each p2 In arr
                Dim v = p2.GetValue(p)
                k &= If(String.IsNullOrEmpty(k), "", ",") & """" & p2.Name & """:""" & v.ToString.Replace("\", "\\") & """"
            Next
            s2 &= k & "}"
        Next
        s &= s2
        s &= "]}"
        Return s
    End Function
    Public Function JsonConvert(s As String) As clsVerInfor
        Dim retObj = New clsVerInfor
        Dim arr = CutRegex(s, "(?<ketqua>\[.+?\])")
        Dim arrObj = arr(0).Split(New String() {"},{"}, StringSplitOptions.None)
        For Each p In arrObj
            Dim k As String = p.Replace("[{", "").Replace("}]", "")
            Dim arrKV = k.Split(New String() {""",""", """:"""}, StringSplitOptions.None)
            'tao doi tuong jaowis
            Dim xObj As New FileInfor("", "", "")
            retObj.ListFile.Add(xObj)
            Dim arr2 = xObj.GetType().GetFields()
            For Each p2 In arr2
                Dim iIndex = Array.IndexOf(arrKV, p2.Name)
                ' The first key of an object keeps its leading quote after splitting, so the name
                ' is also searched with a quote in front.
                If iIndex < 0 Then iIndex = Array.IndexOf(arrKV, """" & p2.Name)
                If iIndex >= 0 Then
                    If iIndex < arrKV.Length - 1 Then
                        Dim s2 = arrKV(iIndex + 1)
                        ' The last value keeps its trailing quote after splitting, so that quote
                        ' is removed before the backslashes are unescaped.
                        If s2(s2.Length - 1) = """" Then s2 = s2.Substring(0, s2.Length - 1)
                        p2.SetValue(xObj, s2.Replace("\\", "\"))
                    End If
                End If
            Next
        Next
        Return retObj
    End Function
    ''' <summary>
    ''' Returns the text of every match, case-insensitive, with the pattern trimmed; an input with
    ''' no match yields an empty array.
    ''' </summary>
    Private Function CutRegex(InputString As String, patem As String) As String()
        Dim lstKQ As New List(Of String)
        Dim mColl As MatchCollection = Regex.Matches(InputString, patem.Trim(), RegexOptions.IgnoreCase)
        For Each mMatch As Match In mColl
            If mMatch.Success Then
                lstKQ.Add(mMatch.Value)
            End If
        Next
        Return lstKQ.ToArray()
    End Function
    ''' <summary>
    ''' Loops back to KT1 until CheckConnect succeeds. Each pass either reads five DES-encrypted
    ''' values from section DB1 of connect.sys or asks the user to edit the settings, and exits the
    ''' process if the user declines.
    ''' </summary>
    Sub KhoiTaoDuLieu()
        Dim bLoiKetNoi As Boolean = False
KT1:

        If mIni_ Is Nothing Then mIni_ = New clsIniFile

        Dim sPathIni As String = My.Application.Info.DirectoryPath & "\connect.sys"

        ' After a failed connection bLoiKetNoi forces the dialog branch even though connect.sys
        ' exists; the dialog branch clears it before retrying.
        If IO.File.Exists(sPathIni) AndAlso Not bLoiKetNoi Then

            Dim s As String
            s = ""
            s = GiaiMa(mIni_.ReadString("A1", "", "DB1", sPathIni))
            ' A value that decrypts to an empty string keeps the previous setting; GiaiMa returns
            ' the exception message on failure, which is non-empty and so is assigned.
            If Not String.IsNullOrEmpty(s) Then duLieuLamViec_.Server = s
            s = ""
            s = GiaiMa(mIni_.ReadString("A4", "", "DB1", sPathIni))
            If Not String.IsNullOrEmpty(s) Then duLieuLamViec_.DataSource = s
            s = ""
            s = GiaiMa(mIni_.ReadString("A2", "", "DB1", sPathIni))
            If Not String.IsNullOrEmpty(s) Then duLieuLamViec_.UserID = s
            s = ""
            s = GiaiMa(mIni_.ReadString("A3", "", "DB1", sPathIni))
            If Not String.IsNullOrEmpty(s) Then duLieuLamViec_.Password = s
            s = ""
            s = GiaiMa(mIni_.ReadString("A5", "", "DB1", sPathIni))
            If Not String.IsNullOrEmpty(s) Then duLieuLamViec_.Server2 = s

        Else
            If MsgBox("Có lỗi khi kết nối dữ liệu. Bạn có muốn xem lại cấu hình kết nối không ?", vbQuestion + vbYesNo) = vbYes Then
                Dim myFr As New frmConfigConnect
                myFr.ShowDialog()
                bLoiKetNoi = False : GoTo KT1
            Else
                Environment.Exit(0)
            End If
        End If
        If Not duLieuLamViec_.CheckConnect() Then bLoiKetNoi = True : GoTo KT1
        clsFileServer.ConnectString = duLieuLamViec_.GetSqlConn()
        clsFileServer.IdMay = My.Computer.Name
    End Sub

    ''' <summary>
    ''' The key is the first 8 characters of mKey followed by a fixed suffix, so mKey needs at least
    ''' 2 characters; an empty mStr becomes the encryption of "" and so decrypts to "". Any failure
    ''' returns the exception's message instead of throwing.
    ''' </summary>
    Public Function GiaiMa(mStr As String, mKey As String) As String
        Dim retStr As String
        Try
            If mStr.Length = 0 Then mStr = MaHoa("", mKey)
            Dim byteInput() As Byte
            key = System.Text.Encoding.UTF8.GetBytes(String.Format("{0}BVSTV4", mKey).Substring(0, 8))
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider
            byteInput = Convert.FromBase64String(mStr)
            Dim ms As New System.IO.MemoryStream
            Dim cs As New CryptoStream(ms, des.CreateDecryptor(key, IV), CryptoStreamMode.Write)
            cs.Write(byteInput, 0, byteInput.Length)
            cs.FlushFinalBlock()
            Dim oEncoding As Encoding = System.Text.Encoding.UTF8
            retStr = oEncoding.GetString(ms.ToArray)
        Catch ex As Exception
            retStr = ex.Message
        End Try
        Return retStr
    End Function

    ''' <summary>
    ''' Encrypts the UTF-8 bytes with DES using the same key derivation and IV as GiaiMa, then
    ''' Base64-encodes the result so it can be stored as text.
    ''' </summary>
    Public Function MaHoa(mStr As String, mKey As String) As String
        ' Mã hóa một chuỗi dùng DES
        Dim retStr As String
        Try
            key = System.Text.Encoding.UTF8.GetBytes(String.Format("{0}BVSTV4", mKey).Substring(0, 8))
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider()
            Dim byteInput() As Byte = Encoding.UTF8.GetBytes(mStr)
            Dim ms As New System.IO.MemoryStream
            Dim cs As New CryptoStream(ms, des.CreateEncryptor(key, IV), _
                CryptoStreamMode.Write)
            cs.Write(byteInput, 0, byteInput.Length)
            cs.FlushFinalBlock()
            retStr = Convert.ToBase64String(ms.ToArray)
        Catch ex As Exception
            retStr = ex.Message
        End Try
        Return retStr
    End Function
    ''' <summary>
    ''' Encrypts with the fixed module key; the values KhoiTaoDuLieu reads are decrypted with the
    ''' matching one-argument GiaiMa.
    ''' </summary>
    Public Function MaHoa(_s As String) As String
        Return MaHoa(_s, "TORVERO.0")
    End Function
    Public Function GiaiMa(_s As String) As String
        Return GiaiMa(_s, "TORVERO.0")
    End Function
End Module
