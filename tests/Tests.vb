' Needs what tests/run starts: the SQL Server stand-in on 127.0.0.1,14330 (this machine is its server machine) and on
' 127.0.0.1,14331 (server machine MAYCHU), on one database file; and LrMain.exe 1.0.0.0 and 2.0.0.0 in stubs/LrMain/bin/v1 and v2.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests share connect.sys beside the program, the static duLieuLamViec_ and ModChung's
''' _IsServer, so they must run one at a time.
''' </summary>
Public Class Tests
    Const MayA = "127.0.0.1,14330", MayB = "127.0.0.1,14331"
    Shared ReadOnly ThuMuc As String = My.Application.Info.DirectoryPath
    ''' <summary>
    ''' Lazy makes the server-side run happen once, whichever of the two tests that need it comes
    ''' first.
    ''' </summary>
    Shared ReadOnly ChayMayChu As New Lazy(Of String)(Function() ChayTorvero("srv", MayA, "v2", "LrThietLap.dll"))

    Shared Sub DatMayChu(sServer As String)
        duLieuLamViec_ = New ConnectData(sServer, "his", "sa", "mk")
        ' Resets ModChung's private _IsServer through reflection, so a value left from the server
        ' set earlier is not reused; renaming that field breaks this line only at run time.
        GetType(ModChung).GetField("_IsServer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, -1)
    End Sub

    ' Runs TORVERO.exe under Mono in a new folder beside LrMain.exe (and copies of it under other names), as the program starts.
    Shared Function ChayTorvero(sTen As String, sServer As String, sLrMain As String, ParamArray arrDll() As String) As String
        ' Climbs four folders from the test output to reach stubs/LrMain/bin/<sLrMain>, so this
        ' path depends on how deep the output folder sits.
        Dim sDir = IO.Path.Combine(ThuMuc, sTen), sLr = IO.Path.Combine(ThuMuc, "..", "..", "..", "..", "stubs", "LrMain", "bin", sLrMain, "LrMain.exe")
        ' Starting from an empty folder keeps files from an earlier run from counting as already
        ' installed.
        If IO.Directory.Exists(sDir) Then IO.Directory.Delete(sDir, True)
        IO.Directory.CreateDirectory(sDir)
        IO.File.Copy(IO.Path.Combine(ThuMuc, "TORVERO.exe"), IO.Path.Combine(sDir, "TORVERO.exe"))
        ' Each name in arrDll is a copy of the same LrMain.exe, so it carries that build's
        ' version. For example, ("srv", MayA, "v2", "LrThietLap.dll") gives both LrThietLap.dll
        ' and LrMain.exe version 2.0.0.0.
        For Each f In arrDll.Append("LrMain.exe")
            IO.File.Copy(sLr, IO.Path.Combine(sDir, f))
        Next
        ' Uses the layout that frmConfigConnect writes, but without A5, so no second server is
        ' set.
        IO.File.WriteAllLines(IO.Path.Combine(sDir, "connect.sys"), {"[DB1]", "A1=" & MaHoa(sServer), "A2=" & MaHoa("sa"), "A3=" & MaHoa("mk"), "A4=" & MaHoa("his")})
        Dim p = Process.Start(New ProcessStartInfo("mono", "TORVERO.exe") With {.WorkingDirectory = sDir, .UseShellExecute = False, .RedirectStandardOutput = True})
        ' Reading all output before WaitForExit keeps a full output pipe from blocking the child
        ' process.
        Dim sOut = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return sOut
    End Function

    <Fact>
    Sub DanhSachPhienBan_QuaJson_GiuNguyen()
        ' One flag per file in the folder; the loop below polls until LoadAllDll has set every
        ' flag, from another thread.
        Dim iLen = IO.Directory.GetFiles(ThuMuc).Length, arrDone(iLen - 1) As Boolean, obj As New clsVerInfor
        LoadAllDll(arrDone, obj, "Z:\ZipTemp")
        Do Until arrDone.All(Function(b) b) : Threading.Thread.Sleep(50) : Loop
        Assert.Equal(IO.Directory.GetFiles(ThuMuc, "*.dll").Length + IO.Directory.GetFiles(ThuMuc, "*.exe").Length, obj.ListFile.Count)
        ' More than one distinct Ver makes the JSON round trip cover different values.
        Assert.True(obj.ListFile.Select(Function(f) f.Ver).Distinct.Count > 1)
        Dim kq = JsonConvert(JsonCreate(obj))
        Assert.Equal(obj.ListFile.Select(Function(f) f.Name & "|" & f.Path & "|" & f.ServerPath & "|" & f.Ver), kq.ListFile.Select(Function(f) f.Name & "|" & f.Path & "|" & f.ServerPath & "|" & f.Ver))
    End Sub

    <Fact>
    Sub CauHinhKetNoi_LuuRoiKhoiTaoDuLieuDocLai()
        IO.File.Delete(ThuMuc & "\connect.sys")
        Dim fr As New frmConfigConnect
        fr.Show()
        ' A password with ';' and a quote checks that the value survives MaHoa and the connection
        ' string intact.
        fr.txtServer.Text = MayA : fr.txtDataSource.Text = "his" : fr.txtUserID.Text = "sa" : fr.txtPassword.Text = "mk;'x" : fr.txtServer2.Text = MayB
        fr.btnLuu.PerformClick()
        Dim sFile = IO.File.ReadAllText(ThuMuc & "\connect.sys")
        For Each s In {"127.0.0.1", "his", "sa", "mk;'x"}
            ' No plain value may appear in the file, so MaHoa must change each of them.
            Assert.DoesNotContain(s, sFile)
        Next
        duLieuLamViec_ = New ConnectData("", "", "", "")
        KhoiTaoDuLieu()
        Assert.Equal({MayA, "his", "sa", "mk;'x", MayB}, {duLieuLamViec_.Server, duLieuLamViec_.DataSource, duLieuLamViec_.UserID, duLieuLamViec_.Password, duLieuLamViec_.Server2})
        Assert.Equal(duLieuLamViec_.GetSqlConn(), clsFileServer.ConnectString)
        ' A connect.sys whose server does not answer: KhoiTaoDuLieu asks, and reads what frmConfigConnect saves.
        IO.File.WriteAllLines(ThuMuc & "\connect.sys", {"[DB1]", "A1=" & MaHoa("127.0.0.1,1"), "A4=" & MaHoa("his")})
        duLieuLamViec_ = New ConnectData("", "", "", "")
        ' KhoiTaoDuLieu blocks inside its dialogs. This WinForms Timer ticks on the same UI thread
        ' through their message loops, fills in and saves frmConfigConnect, or presses the
        ' AcceptButton of any other open form.
        Dim tm As New Timer With {.Interval = 300, .Enabled = True}
        AddHandler tm.Tick, Sub()
                                For Each f As Form In Application.OpenForms
                                    Dim fc = TryCast(f, frmConfigConnect)
                                    ' One action per tick; Exit Sub leaves the next form to the
                                    ' following tick.
                                    If fc IsNot Nothing Then fc.txtServer.Text = MayA : fc.txtDataSource.Text = "his" : fc.txtUserID.Text = "sa" : fc.btnLuu.PerformClick() : Exit Sub
                                    If f.AcceptButton IsNot Nothing Then f.AcceptButton.PerformClick() : Exit Sub
                                Next
                            End Sub
        KhoiTaoDuLieu()
        tm.Stop()
        Assert.Equal(MayA, duLieuLamViec_.Server)
    End Sub

    <Fact>
    Sub CheckConnect_DungServer2_KhiServerKhongTraLoi()
        Dim cd As New ConnectData("127.0.0.1,1", "his", "sa", "mk")
        ' Port 1 never answers and Server2 is still empty, so there is no fallback.
        Assert.False(cd.CheckConnect())
        cd.Server2 = MayB
        Assert.True(cd.CheckConnect())
        Assert.Equal(MayB, cd.Server)
    End Sub

    <Fact>
    Sub BangPhienBan_TaoMotLan_LuuThemRoiSua()
        DatMayChu(MayA)
        ' The long sDai checks that a large mValue is saved and read back whole.
        Dim sSQL = "Select Top 1 * From tbl_his_ver Where mKey = 'KiemTra'", sDai = New String("x"c, 5000)
        CapNhatCauTruc()
        Dim odt = duLieuLamViec_.LayBangDL(sSQL)
        ' Top 1 with no match still returns the schema; the row assumes tbl_his_ver has exactly
        ' mKey and mValue, in that order.
        odt.Rows.Add("KiemTra", "1")
        duLieuLamViec_.CNDLServer(odt, "Select * From tbl_his_ver")
        ' A second CapNhatCauTruc after a row is saved must keep both the table and the row.
        CapNhatCauTruc()
        odt = duLieuLamViec_.LayBangDL(sSQL)
        odt.Rows(0)("mValue") = sDai
        duLieuLamViec_.CNDLServer(odt, "Select * From tbl_his_ver")
        Assert.Equal(sDai, duLieuLamViec_.LayBangDL(sSQL).Rows(0)("mValue"))
        duLieuLamViec_.ThucThiSQL("Delete From tbl_his_ver Where mKey = 'KiemTra'")
    End Sub

    <Fact>
    Sub IsMayChu_TheoTenMayChuCuaSQLServer()
        DatMayChu(MayA)
        Assert.True(IsMayChu())
        ' Both listeners share one database, so only the server machine's name can change the
        ' answer.
        DatMayChu(MayB)
        Assert.False(IsMayChu())
    End Sub

    <Fact>
    Sub GetFile_DocMotDoan_VaNothingKhiKhongCoFile()
        ' MayB reports the server machine MAYCHU, and IdMay becomes the workstation name sent with
        ' the connection.
        Dim fs As New clsServerFileTranfer With {.ConnectString = New ConnectData(MayB, "his", "sa", "mk").GetSqlConn(), .IdMay = "MAYTRAM"}
        ' The apostrophe in the file name checks that GetFile doubles quotes inside its SQL.
        Dim sFile = IO.Path.Combine(ThuMuc, "it's.bin")
        IO.File.WriteAllBytes(sFile, {1, 2, 3, 4, 5, 6})
        Assert.Equal(New Byte() {3, 4, 5}, fs.GetFile(sFile, 2, 3))
        ' A negative length reads to the end: 6 bytes minus offset 2 gives the 4 bytes {3,4,5,6}.
        Assert.Equal(New Byte() {3, 4, 5, 6}, fs.GetFile(sFile, 2, -1))
        Assert.Null(fs.GetFile(sFile & ".khong", 0, -1))
    End Sub

    <Fact>
    Sub MayChu_LuuPhienBan_NenFile_ChayLrMain()
        Dim sDir = IO.Path.Combine(ThuMuc, "srv")
        Assert.Equal("LrMain 2.0.0.0 started in " & sDir, ChayMayChu.Value.Trim)
        DatMayChu(MayA)
        Dim obj = JsonConvert(duLieuLamViec_.LayBangDL("Select Top 1 * From tbl_his_ver").Rows(0)("mValue"))
        ' TORVERO.exe keeps its own version, while the files copied from the v2 LrMain report
        ' 2.0.0.0.
        Assert.Equal({"LrMain.exe 2.0.0.0", "LrThietLap.dll 2.0.0.0", "TORVERO.exe 1.0.0.0"}, obj.ListFile.Select(Function(f) f.Name & " " & f.Ver).OrderBy(Function(s) s))
        ' The first entry's ServerPath is expected to hold one .gz for each listed file.
        Assert.Equal({"LrMain.exe.gz", "LrThietLap.dll.gz", "TORVERO.exe.gz"}, IO.Directory.GetFiles(obj.ListFile(0).ServerPath).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Sub MayTram_TaiBanMoi_ChayLrMain()
        ' Forces the server run first, so version 2 is already stored before this client starts
        ' with the v1 copy.
        Assert.NotNull(ChayMayChu.Value)
        Dim sDir = IO.Path.Combine(ThuMuc, "cli")
        Assert.Equal("LrMain 2.0.0.0 started in " & sDir, ChayTorvero("cli", MayB, "v1").Trim)
        Assert.Equal("2.0.0.0", Reflection.AssemblyName.GetAssemblyName(IO.Path.Combine(sDir, "LrMain.exe")).Version.ToString)
        Assert.True(IO.File.Exists(IO.Path.Combine(sDir, "LrThietLap.dll")))
        ' TORVERO.exe must match the copied original byte for byte.
        Assert.Equal(IO.File.ReadAllBytes(IO.Path.Combine(ThuMuc, "TORVERO.exe")), IO.File.ReadAllBytes(IO.Path.Combine(sDir, "TORVERO.exe")))
    End Sub
End Class
