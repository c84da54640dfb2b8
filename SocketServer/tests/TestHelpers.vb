Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

'窗口测试与库测试都用固定端口，不能同时运行
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestHelpers
    '处理窗口消息，直到条件成立（默认最多五秒）
    Public Sub Pump(ByVal done As Func(Of Boolean), Optional ByVal seconds As Double = 5)
        ' With a deadline, a condition that never holds simply returns after the given seconds;
        ' callers fail on their own asserts, and Pump with False works as a plain wait that keeps
        ' messages flowing.
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not done() AndAlso DateTime.Now < until
            Application.DoEvents()
            ' Sleeping 10 ms between passes stops the wait from spinning.
            Thread.Sleep(10)
        End While
    End Sub
End Module

'记录控制器经窗口的同步上下文发来的事件
Class EventLog
    Private ReadOnly events As New List(Of KeyValuePair(Of String, Object))

    '等到名为 name 的事件发生，取出它的参数
    Public Function Take(ByVal name As String) As Object
        Pump(Function() Count(name) > 0)
        ' If the event never came, FindIndex gives -1, the indexing throws and the test fails.
        Dim i As Integer = events.FindIndex(Function(ev) ev.Key = name)
        Dim data As Object = events(i).Value
        ' Removing the entry means repeated Take calls for one name return its events in arrival
        ' order.
        events.RemoveAt(i)
        Return data
    End Function

    Public Function Count(ByVal name As String) As Integer
        Return events.Where(Function(ev) ev.Key = name).Count()
    End Function

    Protected Sub Add(ByVal name As String, ByVal data As Object)
        events.Add(New KeyValuePair(Of String, Object)(name, data))
    End Sub
End Class
