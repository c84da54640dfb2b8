Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

'窗口测试与库测试都用固定端口，不能同时运行
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestHelpers
    '处理窗口消息，直到条件成立（默认最多五秒）
    Public Sub Pump(ByVal done As Func(Of Boolean), Optional ByVal seconds As Double = 5)
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not done() AndAlso DateTime.Now < until
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub
End Module
