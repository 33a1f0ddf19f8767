' Runs a ping console tool: Main parses the command-line switches into module-level settings, then
' calls Run_Ping the requested number of times against the destination, sleeping between sends.
' Run_Ping prints one line per reply or failure, counts it in OkCnt or NGCnt and feeds round-trip
' times to TripSave, which keeps the minimum, maximum and average. Command_End prints the loss and
' timing summary from that shared state, either at the end of Main or from the Ctrl+C handler.
' Each printed line is also appended to the -o file through WriteLineFile when one is given. The
' remaining functions query network adapters and quote CSV fields.
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Threading

Module Module1
    ''' <summary>
    ''' Created on the first Run_Ping call and reused for every later send.
    ''' </summary>
    Public mainPing As Ping = Nothing
    Const ApVer As String = "1.0"

    Const Def_TTL As Integer = 64
    ''' <summary>
    ''' These settings start at their Def_ constants and are overwritten by Main's switch parsing
    ''' before any ping is sent.
    ''' </summary>
    Public TTL As Integer = Def_TTL

    Const Def_DontFragment As Boolean = False
    Public DontFragment As Boolean = Def_DontFragment

    Const Def_SendByte As Integer = 32
    Public SendByte As Integer = Def_SendByte
    Const Def_TimeOut As Integer = 1000
    Public TimeOut As Integer = Def_TimeOut
    Const Def_RunCnt As Integer = 4
    Public RunCnt As Integer = Def_RunCnt
    Const Def_RunInt As Integer = 1
    Public RunInt As Integer = Def_RunInt
    Public TotalSendCnt As Integer
    Public TotalRecCnt As Integer
    ''' <summary>
    ''' Round-trip statistics filled by TripSave; TripSave treats a TripMin or TripMax of 0 as not
    ''' yet set.
    ''' </summary>
    Public TripMin As Integer
    Public TripMax As Integer
    Public TripAvr As Integer
    ''' <summary>
    ''' Destination host; Main accepts an argument as this value only when it contains a dot.
    ''' </summary>
    Public DesTIP As String = ""
    ''' <summary>
    ''' Empty means no log file; each caller checks Length before calling WriteLineFile, which opens
    ''' this path.
    ''' </summary>
    Public LogFile As String = ""
    ''' <summary>
    ''' Set by -m to add tenths of a second to the timestamps.
    ''' </summary>
    Public msecFG As Boolean = False
    ''' <summary>
    ''' Successful replies and failed statuses; their sum is the sent count in the summary.
    ''' </summary>
    Public OkCnt As Long
    Public NGCnt As Long
    Private Const DefAdapterName As String = "イーサネット アダプター ローカル エリア接続:"

    ''' <summary>
    ''' Module constructor, so the Ctrl+C hook and the encoding provider are in place before Main
    ''' runs.
    ''' </summary>
    Sub New()
        AddHandler Console.CancelKeyPress, AddressOf Ctrl_C_Pressed
        ' WriteLineFile writes Shift_JIS, which .NET has only through the code-pages provider.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>
    ''' Prints the summary when Ctrl+C is pressed; e.Cancel stays False, so the process then
    ''' terminates, which is how an -n -1 run ends.
    ''' </summary>
    Sub Ctrl_C_Pressed(ByVal sender As Object, ByVal e As ConsoleCancelEventArgs)
        Command_End()
    End Sub

    ''' <summary>
    ''' Myハンドラ
    ''' </summary>
    Sub MyHandler(ByVal sender As Object, ByVal e As ConsoleCancelEventArgs)
    End Sub

    Public Sub Command_End()
        Dim buffer As String

        Console.WriteLine()
        buffer = DesTIP + " の ping 統計:"
        Console.WriteLine(buffer)
        If LogFile.Length > 0 Then
            If 0 <> WriteLineFile(buffer) Then Exit Sub
        End If
        ' For example, OkCnt = 3 and NGCnt = 1 give 3 / 4 * 100 = 75, so 25% loss; with nothing
        ' sent the Else branch avoids dividing by zero.
        If (OkCnt + NGCnt) > 0 Then
            buffer = "   パケット数: 送信 = " + CStr(OkCnt + NGCnt) + "、受信 = " + CStr(OkCnt) + "、損失 =" + CStr(NGCnt) +
                          " (" + CStr(100 - CInt((OkCnt / (OkCnt + NGCnt)) * 100)) + "% の損失)、"
        Else
            buffer = "   パケット数: 送信 = " + CStr(OkCnt + NGCnt) + "、受信 = " + CStr(OkCnt) + "、損失 =" + CStr(NGCnt) +
                          " (100% の損失)、"
        End If
        Console.WriteLine(buffer)
        If LogFile.Length > 0 Then
            If 0 <> WriteLineFile(buffer) Then Exit Sub
        End If
        buffer = " ラウンド トリップの概算時間(ミリ秒)"
        Console.WriteLine(buffer)
        If LogFile.Length > 0 Then
            If 0 <> WriteLineFile(buffer) Then Exit Sub
        End If
        buffer = "    最小 = " + CStr(TripMin) + "ms、最大 =" + CStr(TripMax) + "ms、平均 = " + CStr(TripAvr) + "ms"
        Console.WriteLine(buffer)
        If LogFile.Length > 0 Then
            If 0 <> WriteLineFile(buffer) Then Exit Sub
        End If
    End Sub

    Sub Main(ByVal args As String())
        Dim str As String
        Dim idx As Integer
        Dim buff As String
        Dim FlagParam As Boolean

        buff = ""
        idx = 0

        str = ""
        FlagParam = False
        Dim FlagC As Boolean = False
        Try
            If args.Length > 0 Then
                ' RunCnt is reset here, so an -n value that is neither non-negative nor -1 leaves
                ' the default of 4.
                idx = 0 : RunCnt = Def_RunCnt

                ' idx tracks the position of str so a switch can read its value from args(idx +
                ' 1). A switch that takes a value sets FlagParam, and Case Else then consumes the
                ' next argument as that value instead of treating it as the destination.
                For Each str In args
                    Select Case LCase(str)
                        ' Values are assigned from strings by implicit conversion; a non-numeric
                        ' value throws and ends in the outer Catch, which prints the error.
                        Case "-i" : If (args.Length > idx + 1) Then : RunInt = args(idx + 1) : Else : Console.WriteLine("エラー -i パラメータの後に連続して実施する間隔(秒)を指定して下さい。") : Exit Sub : End If : FlagParam = True
                        Case "-l" : If (args.Length > idx + 1) Then : SendByte = args(idx + 1) : Else : Console.WriteLine("エラー -l パラメータの後に送信バッファーのサイズを指定して下さい。") : Exit Sub : End If : FlagParam = True
                        Case "-m" : msecFG = True : FlagParam = False
                        Case "-n" : If (args.Length > idx + 1) Then
                                If CInt(args(idx + 1)) >= 0 Then        '繰り返し数の指定
                                    RunCnt = args(idx + 1)
                                ElseIf CInt(args(idx + 1)) = -1 Then
                                    RunCnt = -1
                                End If
                            Else
                                Console.WriteLine("エラー -n パラメータの後に実施回数を指定して下さい。") : Exit Sub : End If : FlagParam = True
                        Case "-f" : DontFragment = True
                        Case "-t" : If (args.Length > idx + 1) Then : TTL = args(idx + 1) : Else : Console.WriteLine("エラー -t パラメータの後にTTL(Time To Live)の値を指定して下さい。") : Exit Sub : End If : FlagParam = True
                        Case "-w" : If (args.Length > idx + 1) Then : TimeOut = args(idx + 1) : Else : Console.WriteLine("エラー -w パラメータの後にタイムアウトの値 (ミリ秒)を指定して下さい。") : Exit Sub : End If : FlagParam = True
                        Case "-s" : If (args.Length > idx + 1) Then : buff = args(idx + 1) : Else : Console.WriteLine("エラー -s パラメータの後にソースアドレスを指定して下さい。") : Exit Sub : End If : FlagParam = True
                        Case "-o" : If (args.Length > idx + 1) Then : LogFile = args(idx + 1) : Else : Console.WriteLine("エラー -o パラメータの後にファイル名を指定して下さい。") : Exit Sub : End If : FlagParam = True
                        Case "-c" : FlagC = True
                        Case "-?", "/?" : Help_Write() : Exit Sub

                        Case Else
                            If FlagParam = False Then
                                If 0 < InStr(str, ".") Then : DesTIP = str
                                Else : Console.WriteLine("オプション " + str + " は無効です。") : Exit Sub : End If
                            Else
                                FlagParam = False
                            End If
                    End Select
                    idx += 1
                Next
                If DesTIP <> "" Then
                    Console.WriteLine()
                    str = DesTIP + " に ping を送信しています " + CStr(SendByte) + " バイトのデータ:"
                    Console.WriteLine(str)
                    If LogFile.Length > 0 Then
                        If 0 <> WriteLineFile(str) Then Exit Sub
                    End If

                    If RunCnt >= 0 Then
                        idx = RunCnt
                        While idx >= 1
                            Run_Ping(DesTIP, LogFile, FlagC)
                            ' The wait is Def_TimeOut (1000 ms) times RunInt, so -i 2 waits 2000
                            ' ms.
                            If idx > 0 Then Thread.Sleep(Def_TimeOut * RunInt)
                            idx -= 1
                        End While
                    Else
                        ' RunCnt is not changed inside this loop, so it runs until the process is
                        ' stopped with Ctrl+C.
                        While RunCnt = -1
                            Run_Ping(DesTIP, LogFile, FlagC)
                            Thread.Sleep(Def_TimeOut * RunInt)
                        End While
                    End If
                End If
                ' Runs even without a destination, which prints an all-zero summary through the
                ' 100% loss branch.
                Command_End()
            Else
                Help_Write()
            End If
        Catch
            Console.WriteLine(Err.Description)
        End Try
    End Sub
    Private Sub TripSave(TripTime As Integer)
        ' Static locals keep the running sum and count across calls for the life of the process.
        Static TripAll As Long
        Static TripCnt As Long

        ' Zero-millisecond replies still count in OkCnt but are left out of the minimum, maximum
        ' and average.
        If TripTime <= 0 Then Exit Sub
        If TripMin = 0 Or TripMin > TripTime Then : TripMin = TripTime : End If
        If TripMax = 0 Or TripMax < TripTime Then : TripMax = TripTime : End If

        ' TripCnt counts the replies summed in TripAll. For example, 10 ms then 20 ms gives
        ' TripAll = 30 and TripCnt = 2, so the average is 15. An average of 7.5 rounds to 8.
        TripCnt += 1
        If TripAll = 0 Then : TripAll = TripTime : TripAvr = TripAll
        Else : TripAll += TripTime : TripAvr = (TripAll / TripCnt) : End If

    End Sub
    Private Sub Run_Ping(ByVal dIPAdress As String, ByVal LogFile As String, ByVal CSVFg As Boolean)
        Dim reply As PingReply
        Dim buffer As String
        Dim buff As String = ""

        If mainPing Is Nothing Then mainPing = New Ping()

        ' Don't Fragment is set only with -f.
        Dim options As PingOptions = New PingOptions(TTL, DontFragment)

        ' The payload is SendByte copies of "A", so -l 64 sends 64 bytes, the size shown in each
        ' reply line.
        Dim sendbuff As Byte() = Encoding.ASCII.GetBytes(New String("A"c, SendByte))
        Try
            If msecFG Then
                ' The timestamp is taken before the send. The "f" specifier adds tenths of a
                ' second, and the CSV form puts a comma between date and time so they become
                ' separate columns.
                If CSVFg Then : buffer = Now.ToString("yyyy/MM/dd,HH:mm:ss.f")
                Else : buffer = Now.ToString("yyyy/MM/dd HH:mm:ss.f") : End If
            Else
                If CSVFg Then : buffer = Now.ToString("yyyy/MM/dd,HH:mm:ss")
                Else : buffer = Now.ToString("yyyy/MM/dd HH:mm:ss") : End If
            End If

            reply = mainPing.Send(dIPAdress, TimeOut, sendbuff, options)
            ' Any status other than Success is reported as TimeOut and counted in NGCnt.
            If reply.Status = IPStatus.Success Then           'pingコマンドの返信が正常の場合
                If CSVFg Then
                    buff = dIPAdress + "," + buffer + ",応答有,バイト数=," + CStr(sendbuff.Length) + ",時間=," + CStr(reply.RoundtripTime) + ",TTL=," + CStr(reply.Options.Ttl)
                Else
                    buff = dIPAdress + " " + buffer + " 応答有 バイト数 =" + CStr(sendbuff.Length) + " 時間 =" + CStr(reply.RoundtripTime) + "ms TTL=" + CStr(reply.Options.Ttl)
                End If
                OkCnt += 1
                TripSave(reply.RoundtripTime)
            Else
                If CSVFg Then
                    buff = dIPAdress + "," + buffer + ",TimeOut"
                Else
                    buff = dIPAdress + " " + buffer + " TimeOut"
                End If
                NGCnt += 1
            End If
            Console.WriteLine(buff)
            If LogFile.Length > 0 Then
                If 0 <> WriteLineFile(buff) Then Exit Sub
            End If
        Catch
            ' An exception from Send, such as for a host that cannot be resolved, is printed and
            ' logged without changing OkCnt or NGCnt, so it is not reflected in the summary
            ' counts.
            buff = Err.Description
            Console.WriteLine(buff)
            If LogFile.Length > 0 Then
                If 0 <> WriteLineFile(buff) Then Exit Sub
            End If
        End Try
    End Sub
    ''' <summary>
    ''' ヘルプの表示
    ''' </summary>
    Private Sub Help_Write()
        Console.WriteLine("PingT バージョン:" + ApVer)
        Console.WriteLine("使用法: pingt [-i 実施間隔] [-n 実施数] [-l サイズ] [-m] [-f] [-t TTL] ")
        Console.WriteLine("      [-w タイムアウト] [-o 出力ファイル名] [-c CSV形式で保存]")
        Console.WriteLine("オプション:")
        Console.WriteLine("　　-i             :連続して実施する間隔(秒)[デフォルト1秒]")
        Console.WriteLine("　　-n 実施数      :実施回数を指定[指定なしは4回,-1は無制限,Ctrl+Cで停止]")
        Console.WriteLine("　　-l サイズ      :送信バッファーのサイズです。")
        Console.WriteLine("　　-m 　　　      :ミリセカンド(小数点以下1桁まで)表示します")
        Console.WriteLine("　　-f             :パケット内の Don't Fragmentフラグを設定します(IPv4のみ)")
        Console.WriteLine("　　-t TTL         :Time To Live です。")
        Console.WriteLine("　　-w タイムアウト:応答を待つタイムアウトの時間(ミリ秒)です。")
        Console.WriteLine("　　-o ファイル名  :実施結果をファイルに出力します")
        Console.WriteLine("　　-c             :CSV(カンマ区切り)形式で出力します(指定無はスペース区切)")
    End Sub

    ''' <summary>
    ''' Reopens and closes the file for each line, appending when AddFg is True and overwriting
    ''' otherwise, in Shift_JIS with a CRLF ending. It writes to the module-level LogFile, not to
    ''' Run_Ping's parameter of the same name. Callers go on only when it returns 0.
    ''' </summary>
    Public Function WriteLineFile(ByVal LineStr As String, Optional AddFg As Boolean = True) As Integer
        Dim Enc As Encoding = Encoding.GetEncoding("Shift_JIS")

        Dim swCsv As StreamWriter
        If AddFg Then : swCsv = New StreamWriter(LogFile, True, Enc)
        Else : swCsv = New StreamWriter(LogFile, False, Enc) : End If
        swCsv.Write(LineStr)
        swCsv.Write(vbCrLf)        '改行を追加
        swCsv.Close()

        Return 0
    End Function

    ''' <summary>
    ''' Applies CSV quoting only when NeedEncloseDoubleQuotes says the field needs it: a,b becomes
    ''' "a,b" while abc stays as it is.
    ''' </summary>
    Private Function EncloseDoubleQuotesIfNeed(ByVal [field] As String) As String
        If NeedEncloseDoubleQuotes([field]) Then
            Return EncloseDoubleQuotes([field])
        End If
        Return [field]
    End Function
    ''' <summary>
    ''' Embedded quotes are doubled before wrapping, so a"b becomes "a""b".
    ''' </summary>
    Private Function EncloseDoubleQuotes(ByVal [field] As String) As String
        If [field].IndexOf(""""c) > -1 Then
            [field] = [field].Replace("""", """""")
        End If

        Return """" & [field] & """"
    End Function
    ''' <summary>
    ''' True for a quote, comma, CR or LF anywhere, or a space or tab at either end, since a CSV
    ''' reader would split or trim such a field.
    ''' </summary>
    Private Function NeedEncloseDoubleQuotes(ByVal [field] As String) As Boolean
        Return [field].IndexOf(""""c) > -1 OrElse _
            [field].IndexOf(","c) > -1 OrElse _
            [field].IndexOf(ControlChars.Cr) > -1 OrElse _
            [field].IndexOf(ControlChars.Lf) > -1 OrElse _
            [field].StartsWith(" ") OrElse _
            [field].StartsWith(ControlChars.Tab) OrElse _
            [field].EndsWith(" ") OrElse _
            [field].EndsWith(ControlChars.Tab)
    End Function

    ''' <summary>
    ''' Sets LocalAdapterIdx to the position, in the GetAllNetworkInterfaces array, of the first
    ''' interface whose Name contains DefAdapterNm and returns 0; when none matches it leaves the
    ''' index at -1 and returns 3333.
    ''' </summary>
    Function LanAdapterList_Get(ByRef LocalAdapterIdx As Short, Optional DefAdapterNm As String = DefAdapterName) As Short
        Dim nicInfoLst As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()

        LocalAdapterIdx = -1
        Dim Ret As Short = 9999

        Dim idx As Integer = -1
        For Each nic In nicInfoLst
            ' idx advances before the skips, so it stays the position in nicInfoLst even when
            ' tunnels or interfaces without a MAC address are passed over.
            idx += 1
            If UCase(nic.NetworkInterfaceType.ToString()) = "TUNNEL" Then Continue For
            If nic.GetPhysicalAddress().ToString() = "" Then Continue For
            If (InStr(nic.Name, DefAdapterNm) > 0) And LocalAdapterIdx < 0 Then : LocalAdapterIdx = idx
            End If
            If nic.Name = DefAdapterNm Then
            End If
        Next
        If LocalAdapterIdx < 0 Then : Ret = 3333 : Return Ret : End If

        Ret = 0
        Return Ret
    End Function
    ''' <summary>
    ''' Returns 0 on success, 3333 if the adapter is not Up, 4444 if its first two unicast
    ''' addresses, as many as it has, are all IPv6 link-local, and 9999 if no adapter has this Id.
    ''' </summary>
    Function NetworkAdpter_Get(ByVal NicID As String) As Short      'NW アダプターの情報を得る
        Dim i, ipidx As Integer
        Dim bin As String
        Dim macAddr As System.Net.NetworkInformation.PhysicalAddress
        Dim macBytes As Byte()
        Dim nicInfoLst As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()
        Dim AdapterID As String = ""
        Dim Ret As Short = 9999

        For Each nic In nicInfoLst
            If nic.Id = NicID Then
                Dim ipInfo As IPInterfaceProperties = nic.GetIPProperties()
                ' The Up check comes first, so an adapter that is not Up returns 3333 whatever its
                ' addresses.
                If nic.OperationalStatus <> OperationalStatus.Up Then : Ret = 3333 : Exit For : End If      'ポートがUpになっていない時NGとする。

                ' Picks the first of the first two unicast addresses that is not IPv6 link-local;
                ' for example, a link-local first address and an IPv4 second address give ipidx =
                ' 1.
                If nic.GetIPProperties().UnicastAddresses.Count > 0 AndAlso nic.GetIPProperties().UnicastAddresses(0).Address.IsIPv6LinkLocal = False Then
                    ipidx = 0
                ElseIf nic.GetIPProperties().UnicastAddresses.Count > 1 AndAlso nic.GetIPProperties().UnicastAddresses(1).Address.IsIPv6LinkLocal = False Then
                    ipidx = 1
                Else
                    Ret = 4444 : Exit For
                End If
                If nic.GetIPProperties().UnicastAddresses(ipidx).PrefixOrigin <> PrefixOrigin.Dhcp AndAlso nic.GetIPProperties().UnicastAddresses(ipidx).PrefixOrigin <> PrefixOrigin.WellKnown Then
                End If
                If ipInfo.UnicastAddresses(ipidx).IPv4Mask.ToString() <> Nothing Then
                End If

                macAddr = nic.GetPhysicalAddress()
                macBytes = macAddr.GetAddressBytes()
                ' Builds the MAC address as uppercase two-digit hex pairs joined by colons; Hex
                ' gives one digit below 16, hence the padding, so bytes &H0A and &H1B become
                ' 0A:1B.
                For i = 0 To macBytes.Length - 1
                    bin = UCase(Hex(macBytes(i)))
                    If Len(bin) = 1 Then : bin = "0" + bin : End If
                    If i = 0 Then : AdapterID = bin
                    Else : AdapterID += ":" + bin : End If
                Next
                Ret = 0
                Exit For
            End If
        Next
        Return Ret
    End Function
End Module
