Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports Xunit

'示例程序：打印两边收到的消息，回车后正常结束
Public Class ExampleTests

    <Fact>
    Public Sub PrintsBothSidesAndEndsAfterEnter()
        ' Runs the built example on port 4541 with a single word, so exactly one request and one
        ' reply are printed; UTF-8 decoding keeps the text intact.
        Dim start As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Example.exe"), "--port 4541 你好") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .StandardOutputEncoding = Encoding.UTF8}
        Using example As Process = Process.Start(start)
            Dim lines As New List(Of String)
            Do
                lines.Add(example.StandardOutput.ReadLine())
            Loop Until lines.Last() Is Nothing OrElse lines.Last() = "客户端收到: 回复: 你好"
            ' The empty line answers the example's ReadLine, which lets it close the client, stop
            ' the server and exit.
            example.StandardInput.WriteLine()
            Assert.True(example.WaitForExit(5000))
            Assert.Equal(0, example.ExitCode)
            Assert.Equal({"按回车键结束", "客户端连接: True", "服务端收到: 你好", "客户端收到: 回复: 你好"}, lines)
        End Using
    End Sub
End Class
