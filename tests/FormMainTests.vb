Public Class FormMainTests

    Private Const ABOUT_TITLE As String = "Office Image Reducer 02.02-180210"

    <Fact>
    Public Sub StartShowsTitleAndAboutText()
        Using f As New FormMain()
            f.Show()
            Assert.Equal(ABOUT_TITLE, f.Text)
            Assert.Contains("ここに docx xlsx pptx ファイルをドラックアンドドロップしてください。", f.Controls("TextBox4").Text)
        End Using
    End Sub

    <Fact>
    Public Sub AboutButtonPrintsAboutTextAgain()
        Using f As New FormMain()
            f.Show()
            DirectCast(f.Controls("Button4"), Button).PerformClick()
            Dim text As String = f.Controls("TextBox4").Text
            Assert.Equal(2, (text.Length - text.Replace(ABOUT_TITLE, "").Length) \ ABOUT_TITLE.Length)
        End Using
    End Sub

    <Fact>
    Public Sub ClearButtonEmptiesLogBox()
        Using f As New FormMain()
            f.Show()
            DirectCast(f.Controls("Button5"), Button).PerformClick()
            Assert.Equal("", f.Controls("TextBox4").Text)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingAppendsWholeSessionToDatedLogFile()
        Dim logFile As String = Path.Combine(Path.GetDirectoryName(GetType(FormMain).Assembly.Location), "Office Image ReducerLog" & Now.ToString("yyMMdd") & ".txt")
        Dim before As Long = If(File.Exists(logFile), New FileInfo(logFile).Length, 0)
        Using f As New FormMain()
            f.Show()
            DirectCast(f.Controls("Button5"), Button).PerformClick()
            f.Close()
        End Using
        Dim session As String = Text.Encoding.UTF8.GetString(File.ReadAllBytes(logFile).Skip(CInt(before)).ToArray())
        Assert.Contains(ABOUT_TITLE, session)
        Assert.EndsWith(" : 終了" & vbCrLf, session)
    End Sub

End Class
