''' <summary>
''' Each test runs the built PingT.dll as a child process, as a user would, and reads its output.
''' </summary>
Public Class PingTTests

    ''' <summary>
    ''' Starts PingT with args; with setup, inside a network namespace of its own whose lo is up and
    ''' that runs the setup shell commands first.
    ''' </summary>
    Private Shared Function Start(args As String, Optional setup As String = Nothing) As Process
        Dim psi As ProcessStartInfo
        If setup Is Nothing Then
            psi = New ProcessStartInfo("dotnet", "PingT.dll " & args)
        Else
            ' In a new network namespace lo starts down, so it is brought up before the setup
            ' commands run; exec makes the started process PingT itself rather than a shell
            ' parent.
            psi = New ProcessStartInfo("unshare", {"-n", "sh", "-c", "ip link set lo up; " & setup & "; exec dotnet PingT.dll " & args})
        End If
        ' The test output directory holds PingT.dll, so the relative path in the arguments
        ' resolves there.
        psi.WorkingDirectory = AppContext.BaseDirectory
        psi.RedirectStandardOutput = True
        ' The program's output is Japanese, so standard output is decoded as UTF-8 for the string
        ' comparisons.
        psi.StandardOutputEncoding = Encoding.UTF8
        Return Process.Start(psi)
    End Function

    Private Shared Function Run(args As String, Optional setup As String = Nothing) As String
        Using p = Start(args, setup)
            ' ReadToEnd blocks until the child closes standard output. Standard error is not
            ' redirected, so only standard output is checked.
            Return p.StandardOutput.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Seconds between the first two -m timestamps (mm:ss.f, the pattern's first group).
    ''' </summary>
    Private Shared Function Gap(out As String, pattern As String) As Double
        ' Prefixing "00:" turns mm:ss.f into hh:mm:ss.f so TimeSpan.Parse accepts it; the hour is
        ' dropped, so values lie in 0 to 3600 seconds.
        Dim t = Regex.Matches(out, pattern, RegexOptions.Multiline).Select(Function(m) TimeSpan.Parse("00:" & m.Groups(1).Value).TotalSeconds).ToList()
        ' Adding 3600 before Mod handles an hour rollover: 59:59.9 and 00:00.3 give (0.3 - 3599.9
        ' + 3600) Mod 3600 = 0.4. Fewer than two matches throws.
        Return (t(1) - t(0) + 3600) Mod 3600
    End Function

    <Fact>
    Public Sub HelpWithoutArgumentsOrWithQuestionMark()
        For Each args In {"", "-?"}
            Dim out = Run(args)
            Assert.StartsWith("PingT バージョン:1.0" & vbLf & "使用法: pingt [-i 実施間隔] [-n 実施数]", out)
            Assert.DoesNotContain("ping を送信", out)
        Next
    End Sub

    <Fact>
    Public Sub PingPrintsRepliesAndStatistics()
        Dim out = Run("127.0.0.1 -n 3 -i 0 -l 100 -t 7")
        Assert.Contains("127.0.0.1 に ping を送信しています 100 バイトのデータ:", out)
        Assert.Equal(3, Regex.Matches(out, "^127\.0\.0\.1 \d{4}/\d\d/\d\d \d\d:\d\d:\d\d 応答有 バイト数 =100 時間 =\d+ms TTL=7$", RegexOptions.Multiline).Count)
        Assert.Contains("送信 = 3、受信 = 3、損失 =0 (0% の損失)、", out)
        Dim stamp = DateTime.ParseExact(Regex.Match(out, "\d{4}/\d\d/\d\d \d\d:\d\d:\d\d").Value, "yyyy/MM/dd HH:mm:ss", Nothing)
        ' The stamp is local time, so it must fall within a minute before now.
        Assert.InRange((DateTime.Now - stamp).TotalMinutes, 0, 1)
        ' On a lo with a small MTU, a larger payload is fragmented and answered unless -f sets Don't Fragment.
        Assert.Contains("応答有 バイト数 =2000", Run("127.0.0.1 -n 1 -i 0 -l 2000", "ip link set lo mtu 1280"))
        ' With Don't Fragment set, the 2000-byte packet cannot pass the 1280 MTU, so the ping
        ' times out instead.
        Assert.Contains(" TimeOut", Run("127.0.0.1 -n 1 -i 0 -l 2000 -f", "ip link set lo mtu 1280"))
    End Sub

    <Fact>
    Public Sub RoundTripStatisticsFollowTheReplyTimes()
        ' Loopback answers in 0 ms, which the statistics skip; a slow lo gives real times.
        Dim out = Run("127.0.0.1 -n 3 -i 0 -l 60000", "tc qdisc add dev lo root tbf rate 10mbit burst 70000 latency 400ms")
        ' At 10 mbit a 60000-byte packet takes about 48 ms to pass, and the 70000-byte burst holds
        ' only one, so each reply has a nonzero time.
        Dim times = Regex.Matches(out, "時間 =(\d+)ms").Select(Function(m) CInt(m.Groups(1).Value)).ToList()
        Assert.Equal(3, times.Count)
        Assert.All(times, Sub(t) Assert.True(t > 0))
        ' CInt rounds to the nearest integer, so times 40, 50 and 61 give 151 / 3 = 50.33 and an
        ' expected average of 50.
        Assert.Contains("最小 = " & times.Min() & "ms、最大 =" & times.Max() & "ms、平均 = " & CInt(times.Sum() / 3) & "ms", out)
    End Sub

    <Fact>
    Public Sub UnansweredPingsTimeOutAfterTheWaitGiven()
        ' Ignoring echo requests in the private namespace makes every ping go unanswered.
        Dim out = Run("127.0.0.1 -n 2 -w 200 -i 0 -m", "echo 1 > /proc/sys/net/ipv4/icmp_echo_ignore_all")
        Dim pattern = "^127\.0\.0\.1 \d{4}/\d\d/\d\d \d\d:(\d\d:\d\d\.\d) TimeOut$"
        Assert.Equal(2, Regex.Matches(out, pattern, RegexOptions.Multiline).Count)
        ' With -i 0, the two timeouts should be about the 200 ms wait apart.
        Assert.InRange(Gap(out, pattern), 0.1, 0.6)
        Assert.Contains("送信 = 2、受信 = 0、損失 =2 (100% の損失)、", out)
    End Sub

    <Fact>
    Public Sub CsvFormWithTenthsAndInterval()
        Dim out = Run("127.0.0.1 -c -m -n 2 -i 2")
        Dim pattern = "^127\.0\.0\.1,\d{4}/\d\d/\d\d,\d\d:(\d\d:\d\d\.\d),応答有,バイト数=,32,時間=,\d+,TTL=,\d+$"
        Assert.Equal(2, Regex.Matches(out, pattern, RegexOptions.Multiline).Count)
        ' With -i 2, the two replies should be about two seconds apart.
        Assert.InRange(Gap(out, pattern), 1.8, 2.5)
    End Sub

    <Fact>
    Public Sub CtrlCEndsAnUnlimitedRunWithTheStatistics()
        Using p = Start("127.0.0.1 -n -1")
            Dim line As String
            Do
                line = p.StandardOutput.ReadLine()
            Loop Until line Is Nothing OrElse line.Contains("応答有")
            Assert.NotNull(line)
            ' SIGINT is what Ctrl+C sends. WaitForExit waits only for the kill command, and the
            ' following ReadToEnd waits for PingT to finish.
            Process.Start("kill", "-INT " & p.Id).WaitForExit()
            Dim rest = p.StandardOutput.ReadToEnd()
            ' The backreference \1 requires the received count to equal the sent count.
            Assert.Matches("送信 = (\d+)、受信 = \1、損失 =0 \(0% の損失\)、", rest)
            Assert.Contains("最小 = 0ms、最大 =0ms、平均 = 0ms", rest)
        End Using
    End Sub

    <Fact>
    Public Sub ArgumentErrorsSendNoPing()
        Assert.Equal("エラー -w パラメータの後にタイムアウトの値 (ミリ秒)を指定して下さい。" & vbLf, Run("127.0.0.1 -w"))
        Assert.Equal("オプション localhost は無効です。" & vbLf, Run("localhost"))
        ' A non-numeric count surfaces the runtime's conversion message as the program's whole
        ' output.
        Assert.Equal("Conversion from string ""x"" to type 'Integer' is not valid." & vbLf, Run("127.0.0.1 -n x"))
    End Sub

    <Fact>
    Public Sub PingThatThrowsIsPrintedAndCountsNothing()
        Dim out = Run("127.0.0.1 -n 1 -l 70000")
        Assert.Contains("The buffer length must not exceed 65500 bytes.", out)
        Assert.DoesNotContain("応答有", out)
        Assert.DoesNotContain("TimeOut", out)
        ' The request that throws is not counted as sent, yet the loss is still shown as 100%.
        Assert.Contains("送信 = 0、受信 = 0、損失 =0 (100% の損失)、", out)
    End Sub

    <Fact>
    Public Sub LogFileAppendsEveryLineInShiftJis()
        Dim log = Path.GetTempFileName()
        Try
            ' Both runs append to the same file, the second in CSV form, so the log must hold both
            ' outputs in order.
            Dim shown = Run("127.0.0.1 -n 1 -i 0 -o " & log) & Run("127.0.0.1 -n 1 -i 0 -c -o " & log)
            ' Console lines end in LF but the log uses CRLF and has no empty lines, so the
            ' expected text is rebuilt that way.
            Dim expected = String.Join(vbCrLf, shown.Split(vbLf).Where(Function(l) l <> "")) & vbCrLf
            Assert.Contains(",応答有,バイト数=,32,", expected)
            Assert.Equal(expected, File.ReadAllText(log, CodePagesEncodingProvider.Instance.GetEncoding("Shift_JIS")))
        Finally
            File.Delete(log)
        End Try
    End Sub
End Class
