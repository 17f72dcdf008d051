Imports System.Threading
Imports System.Windows.Forms

Public Class ClassMyCommon

    Public Const TITLE As String = "Office Image Reducer"
    Public Const VERSION As String = "02.02-180210"
    Public Const OPENING_MSG As String = _
        "Programmed by A.Sample" & vbCrLf & _
        vbCrLf & _
        "下記のWEBサイトから最新版を入手できます。" & vbCrLf & _
        "https://downloads.example/officeimagereducer" & vbCrLf & _
        "下記のSVNリポジトリからソースコードをチェックアウトできます。" & vbCrLf & _
        "svn://svn.example/officeimagereducer/tags" & vbCrLf & _
        vbCrLf & _
        "ここに docx xlsx pptx ファイルをドラックアンドドロップしてください。" & vbCrLf

    Public Shared frmMain As FormMain
    Public Shared Log As ClassLog

#Region "初期化"

    ''' <summary>
    ''' 待ち
    ''' </summary>
    ''' <param name="WaitTime">待ち時間（ミリ秒）</param>
    Public Shared Sub WaitTickCount(ByVal WaitTime As Integer)
        Dim starttick As Integer
        Dim nowtick As Integer
        ' Masking with Integer.MaxValue clears the sign bit, so both tick values are non-negative.
        ' The difference is masked too, so a wait that spans the wrap to zero still ends on time.
        starttick = System.Environment.TickCount And Integer.MaxValue
        Do Until False
            ' DoEvents keeps the window responsive during the wait, and Sleep(1) stops the loop
            ' from spinning the CPU.
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(1)
            nowtick = System.Environment.TickCount And Integer.MaxValue
            ' The only exit is this check, so a WaitTime of zero or less returns after one pass.
            If ((nowtick - starttick) And Integer.MaxValue) >= WaitTime Then Exit Do
        Loop
    End Sub

    Private Declare Function GetSystemMenu Lib "user32" (ByVal hWnd As Integer, ByVal bRevert As Integer) As Integer
    Private Declare Function DeleteMenu Lib "user32" (ByVal hMenu As Integer, ByVal nPosition As Integer, ByVal wFlags As Integer) As Integer
    Private Declare Function DrawMenuBar Lib "user32.dll" (ByVal hWnd As Integer) As Integer

    ''' <summary>
    ''' フォームのコントロールボックスをカスタマイズする
    ''' </summary>
    ''' <param name="f">コントロールボックスをカスタマイズしたいフォーム</param>
    Public Shared Sub FormControlBoxCustomize(ByVal f As Form)
        'Customize ControlBox
        DeleteMenu(GetSystemMenu(f.Handle, False), &H5, &H400)  'SC_MAXIMIZE
        ' This second deletion removes the command by its ID rather than by its menu position.
        DeleteMenu(GetSystemMenu(f.Handle, False), &HF030, &H0) 'SC_MAXIMIZE(KeyBoad)
        DrawMenuBar(f.Handle)
    End Sub

    Public Shared Function AppPath() As String
        ' The result always ends in the directory separator, so callers can append a file name directly.
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & System.IO.Path.DirectorySeparatorChar
    End Function
#End Region

End Class
