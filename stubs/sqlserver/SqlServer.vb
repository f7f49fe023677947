' Stand-in for SQL Server, which can't be had here: a small TDS 7.4 server for the statements that
' BRAROFEN sends, nothing more. Each <name>.mdf in the data folder is a database, ONLINE at start.
' Usage: mono sqlserver.exe PORT USER PASSWORD DATAFOLDER   (listens on 127.0.0.1 only)

Module SqlServer
    Private kullanici As String
    Private sifre As String
    Private veriklasoru As String
    Private ReadOnly durumlar As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Collation sent with each text column: SQL_Latin1_General_CP1_CI_AS.</summary>
    Private ReadOnly harmanlama() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    ''' <summary>A database name in brackets, with "]" doubled inside; group 1 is the name.</summary>
    Private Const koseliad As String = "(?:\[((?:[^\]]|\]\])+)\])"

    Sub Main(ByVal args() As String)
        kullanici = args(1)
        sifre = args(2)
        veriklasoru = args(3)
        For Each mdf As String In Directory.GetFiles(veriklasoru, "*.mdf")
            ' Only databases with an .mdf file exist here, each ONLINE at start; unlike SQL
            ' Server, there are no system databases such as master or tempdb, so sys.databases
            ' never finds those names.
            durumlar(Path.GetFileNameWithoutExtension(mdf)) = "ONLINE"
        Next
        Dim dinleyici As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        dinleyici.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim istemci As TcpClient = dinleyici.AcceptTcpClient()
            Dim oturumu As New Thread(Sub() Oturum(istemci))
            oturumu.IsBackground = True
            oturumu.Start()
        Loop
    End Sub

    Private Sub Oturum(ByVal istemci As TcpClient)
        Using istemci
            Dim akis As NetworkStream = istemci.GetStream()
            Dim tur As Byte
            Dim govde() As Byte = MesajOku(akis, tur)
            While govde IsNot Nothing
                Select Case tur
                    Case 18 : Gonder(akis, OnGiris())
                    Case 16
                        Dim yanit() As Byte = Giris(govde)
                        Gonder(akis, yanit)
                        If yanit(0) = &HAA Then Return
                    Case 1 : Gonder(akis, Yurut(Encoding.Unicode.GetString(govde, BitConverter.ToInt32(govde, 0), govde.Length - BitConverter.ToInt32(govde, 0)), New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase), False))
                    Case 3 : Gonder(akis, Rpc(govde))
                    Case 6 : Gonder(akis, Bitir(&HFD, &H20, 0))
                End Select
                govde = MesajOku(akis, tur)
            End While
        End Using
    End Sub

    ''' <summary>Reads one message, the packets up to the one marked end-of-message.</summary>
    Private Function MesajOku(ByVal akis As Stream, ByRef tur As Byte) As Byte()
        Dim govde As New MemoryStream
        Do
            Dim baslik() As Byte = Oku(akis, 8)
            If baslik Is Nothing Then Return Nothing
            tur = baslik(0)
            Dim parca() As Byte = Oku(akis, baslik(2) * 256 + baslik(3) - 8)
            If parca Is Nothing Then Return Nothing
            govde.Write(parca, 0, parca.Length)
            If (baslik(1) And 1) = 1 Then Return govde.ToArray()
        Loop
    End Function

    Private Function Oku(ByVal akis As Stream, ByVal adet As Integer) As Byte()
        Dim tampon(adet - 1) As Byte
        Dim okunan As Integer = 0
        While okunan < adet
            Dim n As Integer = akis.Read(tampon, okunan, adet - okunan)
            If n <= 0 Then Return Nothing
            okunan += n
        End While
        Return tampon
    End Function

    ''' <summary>Sends a tabular result in packets of at most 4096 bytes.</summary>
    Private Sub Gonder(ByVal akis As Stream, ByVal veri() As Byte)
        Dim konum As Integer = 0
        Dim sira As Byte = 1
        Do
            Dim boy As Integer = Math.Min(4088, veri.Length - konum)
            Dim son As Boolean = konum + boy = veri.Length
            Dim paket(boy + 7) As Byte
            paket(0) = 4
            paket(1) = If(son, CByte(1), CByte(0))
            paket(2) = CByte((boy + 8) >> 8)
            paket(3) = CByte((boy + 8) And &HFF)
            paket(6) = sira
            Array.Copy(veri, konum, paket, 8, boy)
            akis.Write(paket, 0, paket.Length)
            konum += boy
            sira = CByte((sira + 1) Mod 256)
            If son Then Exit Do
        Loop
    End Sub

    ''' <summary>PRELOGIN answer: version 15.0, encryption not supported, no MARS.</summary>
    Private Function OnGiris() As Byte()
        Dim veri() As Byte = {&HF, 0, &H7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0}
        Dim boylar() As Integer = {6, 1, 1, 4, 1}
        Dim yanit As New MemoryStream
        Dim konum As Integer = 26
        For i As Integer = 0 To 4
            yanit.Write({CByte(i), CByte(konum >> 8), CByte(konum And &HFF), 0, CByte(boylar(i))}, 0, 5)
            konum += boylar(i)
        Next
        yanit.WriteByte(&HFF)
        yanit.Write(veri, 0, veri.Length)
        Return yanit.ToArray()
    End Function

    ''' <summary>LOGIN7: a wrong user or password gets error 18456, a right one LOGINACK.</summary>
    Private Function Giris(ByVal govde() As Byte) As Byte()
        Dim ad As String = Encoding.Unicode.GetString(govde, BitConverter.ToUInt16(govde, 40), BitConverter.ToUInt16(govde, 42) * 2)
        Dim parola(BitConverter.ToUInt16(govde, 46) * 2 - 1) As Byte
        For i As Integer = 0 To parola.Length - 1
            Dim b As Integer = govde(BitConverter.ToUInt16(govde, 44) + i) Xor &HA5
            parola(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
        Next
        Dim yanit As New MemoryStream
        Dim y As New BinaryWriter(yanit)
        If ad <> kullanici Or Encoding.Unicode.GetString(parola) <> sifre Then
            Hata(y, 18456, 14, "Login failed for user '" & ad & "'.")
            y.Write(Bitir(&HFD, 2, 0))
            Return yanit.ToArray()
        End If
        Dim ortam As New MemoryStream
        Dim o As New BinaryWriter(ortam)
        o.Write(CByte(1))
        Metin(o, "master")
        Metin(o, "")
        Jeton(y, &HE3, ortam.ToArray())
        Jeton(y, &HE3, {7, 5, harmanlama(0), harmanlama(1), harmanlama(2), harmanlama(3), harmanlama(4), 0})
        Dim onay As New MemoryStream
        Dim a As New BinaryWriter(onay)
        a.Write(CByte(1))
        a.Write(New Byte() {&H74, 0, 0, &H4})
        Metin(a, "Microsoft SQL Server")
        a.Write(New Byte() {15, 0, 7, &HD0})
        Jeton(y, &HAD, onay.ToArray())
        y.Write(Bitir(&HFD, 0, 0))
        Return yanit.ToArray()
    End Function

    ''' <summary>An RPC call of sp_executesql: statement, parameter list, then the named values.</summary>
    Private Function Rpc(ByVal govde() As Byte) As Byte()
        Dim r As New BinaryReader(New MemoryStream(govde))
        r.ReadBytes(r.ReadInt32() - 4)
        Dim adboyu As Integer = r.ReadUInt16()
        Dim yordam As String = If(adboyu = &HFFFF, "sp_executesql", Encoding.Unicode.GetString(r.ReadBytes(adboyu * 2)))
        If adboyu = &HFFFF AndAlso r.ReadUInt16() <> 10 Or yordam <> "sp_executesql" Then
            ' Unlike SQL Server, which runs any stored procedure called by RPC, this stub answers
            ' every procedure except sp_executesql with an error.
            Return HataYaniti("The SQL Server stand-in does not serve this procedure.", True)
        End If
        r.ReadUInt16()
        Dim degerler As New List(Of String)
        Dim parametreler As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim ad As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            Dim deger As String = DegerOku(r)
            If deger Is Nothing And degerler.Count < 2 Then
                ' Only text parameter values are read here, while SQL Server accepts parameters of
                ' every type.
                Return HataYaniti("The SQL Server stand-in serves only text parameters.", True)
            End If
            degerler.Add(deger)
            If degerler.Count > 2 Then parametreler(ad) = deger
        End While
        Return Yurut(degerler(0), parametreler, True)
    End Function

    ''' <summary>A text parameter value (NVARCHAR, NCHAR, NTEXT); Nothing for other types.</summary>
    Private Function DegerOku(ByVal r As BinaryReader) As String
        Select Case r.ReadByte()
            Case &HE7, &HEF
                Dim enbuyuk As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                If enbuyuk <> &HFFFF Then
                    Dim boy As Integer = r.ReadUInt16()
                    Return If(boy = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(boy)))
                End If
                Dim toplam As ULong = r.ReadUInt64()
                Dim metin As New MemoryStream
                Dim parca As Integer = r.ReadInt32()
                While toplam <> ULong.MaxValue And parca > 0
                    metin.Write(r.ReadBytes(parca), 0, parca)
                    parca = r.ReadInt32()
                End While
                Return Encoding.Unicode.GetString(metin.ToArray())
            Case &H63
                r.ReadInt32()
                r.ReadBytes(5)
                Return Encoding.Unicode.GetString(r.ReadBytes(r.ReadInt32()))
        End Select
        r.BaseStream.Position = r.BaseStream.Length
        Return Nothing
    End Function

    ''' <summary>Runs one of the statements BRAROFEN sends; anything else is an error.</summary>
    Private Function Yurut(ByVal komut As String, ByVal parametreler As Dictionary(Of String, String), ByVal rpc As Boolean) As Byte()
        Dim m As Match = Regex.Match(komut, "^\s*SELECT\s+@@SERVERNAME\s*,\s*@@SERVICENAME\s+AS\s+SERVISADI\s*$", RegexOptions.IgnoreCase)
        If m.Success Then Return Sonuc({"", "SERVISADI"}, {Environment.MachineName, "MSSQLSERVER"}, rpc)
        m = Regex.Match(komut, "^\s*SELECT\s+name\s*,\s*state_desc\s+as\s+durum\s+FROM\s+sys\.databases\s+WHERE\s+name\s*=\s*(@\w+)\s*$", RegexOptions.IgnoreCase)
        If m.Success Then
            SyncLock durumlar
                Dim ad As String = Nothing
                parametreler.TryGetValue(m.Groups(1).Value, ad)
                If ad IsNot Nothing AndAlso durumlar.ContainsKey(ad) Then Return Sonuc({"name", "durum"}, {ad, durumlar(ad)}, rpc)
                Return Sonuc({"name", "durum"}, Nothing, rpc)
            End SyncLock
        End If
        m = Regex.Match(komut, "^\s*ALTER\s+DATABASE\s+" & koseliad & "\s+SET\s+(OFFLINE|ONLINE)\s+WITH\s+ROLLBACK\s+IMMEDIATE\s*$", RegexOptions.IgnoreCase)
        If m.Success Then
            Dim ad As String = m.Groups(1).Value.Replace("]]", "]")
            SyncLock durumlar
                If Not durumlar.ContainsKey(ad) Then Return HataYaniti("Database '" & ad & "' does not exist.", rpc)
                ' Only the recorded state changes: unlike SQL Server, WITH ROLLBACK IMMEDIATE ends
                ' no other session and rolls nothing back.
                durumlar(ad) = m.Groups(2).Value.ToUpperInvariant()
            End SyncLock
            Return Bitir(If(rpc, &HFE, &HFD), 0, 0)
        End If
        m = Regex.Match(komut, "^\s*BACKUP\s+DATABASE\s+" & koseliad & "\s+TO\s+DISK\s*=\s*(@\w+)\s+WITH\s+STATS\s*$", RegexOptions.IgnoreCase)
        If m.Success Then
            Dim ad As String = m.Groups(1).Value.Replace("]]", "]")
            Dim hedef As String = Nothing
            parametreler.TryGetValue(m.Groups(2).Value, hedef)
            SyncLock durumlar
                If Not durumlar.ContainsKey(ad) OrElse durumlar(ad) <> "ONLINE" Then
                    Return HataYaniti("Database '" & ad & "' does not exist or is not online.", rpc)
                End If
                Try
                    ' The backup is a plain copy of the .mdf file, not SQL Server's backup format,
                    ' and WITH STATS sends none of the percent-done messages that SQL Server
                    ' sends.
                    File.Copy(Path.Combine(veriklasoru, ad & ".mdf"), hedef, True)
                Catch ex As Exception
                    Return HataYaniti("Cannot open backup device '" & hedef & "'. " & ex.Message, rpc)
                End Try
            End SyncLock
            Return Bitir(If(rpc, &HFE, &HFD), 0, 0)
        End If
        ' Any other statement is refused, where SQL Server would run it.
        Return HataYaniti("The SQL Server stand-in does not serve this statement: " & komut, rpc)
    End Function

    ''' <summary>One result set of text columns, one row or none, and its DONE tokens.</summary>
    Private Function Sonuc(ByVal sutunlar() As String, ByVal satir() As String, ByVal rpc As Boolean) As Byte()
        Dim yanit As New MemoryStream
        Dim y As New BinaryWriter(yanit)
        y.Write(CByte(&H81))
        y.Write(CUShort(sutunlar.Length))
        For Each sutun As String In sutunlar
            y.Write(0)
            y.Write(CUShort(1))
            y.Write(CByte(&HE7))
            y.Write(CUShort(512))
            y.Write(harmanlama)
            Metin(y, sutun)
        Next
        If satir IsNot Nothing Then
            y.Write(CByte(&HD1))
            For Each deger As String In satir
                y.Write(CUShort(deger.Length * 2))
                y.Write(Encoding.Unicode.GetBytes(deger))
            Next
        End If
        Dim adet As Integer = If(satir Is Nothing, 0, 1)
        If rpc Then
            y.Write(Bitir(&HFF, &H11, adet))
            y.Write(Bitir(&HFE, 0, 0))
        Else
            y.Write(Bitir(&HFD, &H10, adet))
        End If
        Return yanit.ToArray()
    End Function

    Private Function HataYaniti(ByVal mesaj As String, ByVal rpc As Boolean) As Byte()
        Dim yanit As New MemoryStream
        Dim y As New BinaryWriter(yanit)
        ' Every error from a statement is number 50000, class 16, where SQL Server reports a
        ' number of its own for each kind of failure.
        Hata(y, 50000, 16, mesaj)
        y.Write(Bitir(If(rpc, &HFE, &HFD), 2, 0))
        Return yanit.ToArray()
    End Function

    Private Sub Hata(ByVal y As BinaryWriter, ByVal numara As Integer, ByVal sinif As Byte, ByVal mesaj As String)
        Dim govde As New MemoryStream
        Dim h As New BinaryWriter(govde)
        h.Write(numara)
        h.Write(CByte(1))
        h.Write(sinif)
        h.Write(CUShort(mesaj.Length))
        h.Write(Encoding.Unicode.GetBytes(mesaj))
        Metin(h, Environment.MachineName)
        Metin(h, "")
        h.Write(1)
        Jeton(y, &HAA, govde.ToArray())
    End Sub

    ''' <summary>A DONE, DONEPROC or DONEINPROC token.</summary>
    Private Function Bitir(ByVal jeton As Byte, ByVal durum As UShort, ByVal adet As Long) As Byte()
        Dim veri As New MemoryStream
        Dim y As New BinaryWriter(veri)
        y.Write(jeton)
        y.Write(durum)
        y.Write(CUShort(0))
        y.Write(adet)
        Return veri.ToArray()
    End Function

    Private Sub Jeton(ByVal y As BinaryWriter, ByVal jeton As Byte, ByVal govde() As Byte)
        y.Write(jeton)
        y.Write(CUShort(govde.Length))
        y.Write(govde)
    End Sub

    Private Sub Metin(ByVal y As BinaryWriter, ByVal deger As String)
        y.Write(CByte(deger.Length))
        y.Write(Encoding.Unicode.GetBytes(deger))
    End Sub
End Module
