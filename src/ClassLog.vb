' Keeps a timestamped log in a TextBox and in a memory buffer that Save appends to a file named
' with the creation date. Put is the usual entry point: it trims old text, calls Add, then scrolls
' to the end. Add and Put move calls from other threads onto the control's thread through Invoke.
Imports System.Windows.Forms

Public Class ClassLog

    Dim LogFileName As String
    Dim _ShadowBuf As String
    Dim _LogTextBox As TextBox

    Public Sub New(ByVal LogTextBox As TextBox)
        _LogTextBox = LogTextBox
        _LogTextBox.Text = ""
        _ShadowBuf = ""
        LogFileName = ClassMyCommon.AppPath() & ClassMyCommon.TITLE & "Log" & Now.ToString("yyMMdd") & ".txt"
    End Sub

    Delegate Sub Add_Callback(ByVal stradd As String)
    Public Sub Add(ByVal stradd As String)
        Dim strdate As String

        If _LogTextBox.InvokeRequired Then
            Dim d As New Add_Callback(AddressOf Add)
            _LogTextBox.Invoke(d, New Object() {stradd})
        Else
            ' Empty input is ignored and gets no timestamp.
            If Len(stradd) = 0 Then Exit Sub
            strdate = Format(Now, "MM/dd HH:mm:ss") & " : "
            stradd = strdate & stradd
            '改行で終わっていたら消す
            If Right(stradd, vbCrLf.Length) = vbCrLf Then
                stradd = Left(stradd, stradd.Length - vbCrLf.Length)
            End If
            '途中の改行の前にも時間を入れる
            stradd = stradd.Replace(vbCrLf, vbCrLf & strdate)
            '改行で終わらせる
            stradd = stradd & vbCrLf
            ' For example, "a" & vbCrLf & "b" & vbCrLf is stored as stamp+"a", CRLF, stamp+"b",
            ' CRLF, so every line carries the same stamp.
            _LogTextBox.Text &= stradd
            ' The buffer holds only text added since the last Save, and DeleteOld never trims it.
            _ShadowBuf &= stradd
        End If
    End Sub

    Delegate Sub Put_Callback(ByVal stradd As String)
    Public Sub Put(ByVal stradd As String)
        If _LogTextBox.InvokeRequired Then
            Dim d As New Put_Callback(AddressOf Put)
            _LogTextBox.Invoke(d, New Object() {stradd})
        Else
            DeleteOld()
            Add(stradd)
            _LogTextBox.SelectionStart = _LogTextBox.Text.Length
            _LogTextBox.ScrollToCaret()
        End If
    End Sub

    Public Sub DebugPut(ByVal stradd As String)
    End Sub

    Public Sub Save()
        ' When the buffer is empty, Length is zero, so nothing is written.
        If _ShadowBuf.Length Then
            System.IO.File.AppendAllText(LogFileName, _ShadowBuf)
            _ShadowBuf = ""
        End If
    End Sub

    Private Sub DeleteOld()
        Dim strlines() As String

        ' Removes leading lines up to each LF until the text is 1024 below MaxLength; one
        ' oversized line clears the box.
        Do While Len(_LogTextBox.Text) > _LogTextBox.MaxLength - 1024
            strlines = Split(_LogTextBox.Text, vbLf, 2)
            If UBound(strlines) > 0 Then
                _LogTextBox.Text = strlines(1)
            Else
                _LogTextBox.Text = ""
            End If
        Loop
    End Sub

    Public Sub Clear()
        ' Unsaved text stays in the buffer.
        _LogTextBox.Text = ""
    End Sub

End Class
