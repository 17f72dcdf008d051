Imports System.Text.RegularExpressions
Imports System.Threading

Public Class ClassLogTests

    <Fact>
    Public Sub EveryLineOfAnEntryIsTimeStamped()
        Dim box As New TextBox()
        Dim log As New ClassLog(box)
        log.Add("first" & vbCrLf & "second" & vbCrLf)
        Assert.Matches(New Regex("^\d\d/\d\d \d\d:\d\d:\d\d : first\r\n\d\d/\d\d \d\d:\d\d:\d\d : second\r\n$"), box.Text)
    End Sub

    <Fact>
    Public Sub EmptyEntryLogsNothing()
        Dim box As New TextBox()
        Dim log As New ClassLog(box)
        log.Put("")
        Assert.Equal("", box.Text)
    End Sub

    <Fact>
    Public Sub PutDropsOldestLinesNearMaxLength()
        Dim box As New TextBox() With {.MaxLength = 1100}
        Dim log As New ClassLog(box)
        log.Add("line one  " & New String("1"c, 30))
        log.Add("line two  " & New String("2"c, 30))
        log.Add("line three" & New String("3"c, 30))
        log.Put("last")
        Assert.DoesNotContain("line one", box.Text)
        Assert.DoesNotContain("line two", box.Text)
        Assert.Contains("line three", box.Text)
        Assert.EndsWith(" : last" & vbCrLf, box.Text)
    End Sub

    <Fact>
    Public Sub PutFromAnotherThreadRunsOnTheBoxThread()
        Dim box As New TextBox()
        box.CreateControl()
        Dim log As New ClassLog(box)
        Dim writer As Thread = Nothing
        AddHandler box.TextChanged, Sub() writer = Thread.CurrentThread
        Dim worker As New Thread(Sub() log.Put("from worker"))
        worker.Start()
        Do While worker.IsAlive
            Application.DoEvents()
        Loop
        Assert.Contains("from worker", box.Text)
        Assert.Same(Thread.CurrentThread, writer)
    End Sub

End Class
