' Takes Office Open XML files (docx, xlsx, pptx and their macro variants) dropped onto a text box,
' re-encodes embedded PNG images as JPEG when that makes them smaller, and writes the result back
' in place. The drop handler drives the whole path for each file: copy it to a temporary zip,
' extract it, pick the media folder, test each PNG with PngTransLayerCheck, convert it, rename the
' references in the .rels files, register the jpeg extension in [Content_Types].xml, rezip, and
' keep the original under a numbered name. Progress goes to the shared Log object, which is
' created at load and writes into TextBox4. The shared frmMain is also set at load, and the drop
' handler reads its back color.
Imports System.IO


Public Class FormMain

    Private Sub FormMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Errors are ignored so that a failure to write or save the log cannot stop the form from
        ' closing.
        On Error Resume Next
        Log.Put("終了" & vbCrLf)
        Log.Save()
    End Sub

    Private Sub FormMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The drop handler reads frmMain.BackColor, so the shared reference is set before anything
        ' else runs.
        frmMain = Me

        FormControlBoxCustomize(Me)
        Me.Text = ClassMyCommon.TITLE & " " & ClassMyCommon.VERSION
        ' Log must exist before Button4.PerformClick below, because Button4_Click writes to it.
        ' TextBox4 is both the log display and the drop target.
        Log = New ClassLog(Me.TextBox4)
        Log.DebugPut("起動しました。" & vbCrLf)
        Me.Button4.PerformClick()
        Me.Show()

        ' The window is made topmost only for WaitTickCount(500), which brings it to the front at
        ' startup without keeping it above other windows.
        Me.TopMost = True
        WaitTickCount(500)
        Me.TopMost = False
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click

        ' Writes the title banner and the drop instructions. This handler also runs once at load
        ' through PerformClick.
        Log.Add("----------------------------------------------------------------" & vbCrLf)
        Log.Add(ClassMyCommon.TITLE & " " & ClassMyCommon.VERSION & vbCrLf)
        Log.Add("Programmed by A.Sample" & vbCrLf & vbCrLf & _
                "下記のWEBサイトから最新版を入手できます。" & vbCrLf & _
                "https://downloads.example/officeimagereducer" & vbCrLf & _
                "下記のSVNリポジトリからソースコードをチェックアウトできます。" & vbCrLf & _
                "svn://svn.repo.example/officeimagereducer/tags" & vbCrLf & vbCrLf & _
                "ここに docx xlsx pptx ファイルをドラックアンドドロップしてください。" & vbCrLf)
        Log.Add(vbCrLf)
        Log.Add("----------------------------------------------------------------" & vbCrLf)

        Log.Put("")

    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        Log.Clear()
    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        ' Close raises FormClosing, which saves the log, before End terminates the process.
        Me.Close()
        End
    End Sub

    Private Sub TextBox4_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TextBox4.DragEnter
        ' Only file-drop data is accepted, so DragDrop only ever receives a list of paths.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Returns 1 when the PNG has a tRNS chunk, or when it is a 32-bit ARGB/PARGB image with any
    ''' pixel whose alpha is below 255; otherwise it returns 0. It logs the reason before returning
    ''' 1. The caller skips images that return 1 because JPEG cannot keep their transparency.
    ''' </summary>
    Private Function PngTransLayerCheck(PngFileName As String) As Integer
        Dim PngFileBuffer() As Byte
        Dim PngFileSize As Integer
        Dim FileName() As String = Split(PngFileName, System.IO.Path.DirectorySeparatorChar)
        Dim FileNameOnly As String = FileName(FileName.Length - 1)
        Dim LengthValue As UInt32

        Dim DataLength As Integer = 0

        ' The file is read whole in pieces of at most 1024 bytes, advancing by what Read actually
        ' returned, because a single Read call may return fewer bytes than requested.
        Using fs As New FileStream(PngFileName, FileMode.Open, FileAccess.Read)
            PngFileSize = fs.Length
            ReDim Preserve PngFileBuffer(PngFileSize - 1)
            Dim ReadLen As Integer
            Dim LoopCount As Integer = PngFileSize
            Do While LoopCount > 0
                ReadLen = fs.Read(PngFileBuffer, DataLength, Math.Min(1024, LoopCount))
                DataLength += ReadLen
                LoopCount -= ReadLen
            Loop
        End Using
        ' Offset 8 skips the PNG signature. Each chunk is a 4-byte big-endian length, a 4-byte
        ' type, the data and a 4-byte CRC, so the loop advances by 4+4+length+4. For example, an
        ' IHDR chunk of length 13 at offset 8 moves the offset to 33.
        DataLength = 8
        Do While DataLength < PngFileSize
            ' Builds the big-endian length. For example, bytes 00 00 00 0D give 13.
            LengthValue = PngFileBuffer(DataLength) * 2 ^ 24 + PngFileBuffer(DataLength + 1) * 2 ^ 16 + PngFileBuffer(DataLength + 2) * 2 ^ 8 + PngFileBuffer(DataLength + 3)
            DataLength += 4
            ' These four bytes spell the chunk type tRNS. Finding it anywhere ends the check at
            ' once.
            If PngFileBuffer(DataLength) = &H74 And PngFileBuffer(DataLength + 1) = &H52 And PngFileBuffer(DataLength + 2) = &H4E And PngFileBuffer(DataLength + 3) = &H53 Then
                Log.Put(FileNameOnly & " has tRNS chunk.")
                Return 1
            End If
            DataLength += 4
            DataLength = DataLength + LengthValue
            DataLength += 4
        Loop

        ' The second test decodes the image. Only 32bpp ARGB and PARGB formats are scanned pixel
        ' by pixel; any other format returns 0 here.
        Using Input_Image As New Bitmap(PngFileName)
            If Input_Image.PixelFormat = Imaging.PixelFormat.Format32bppArgb Or Input_Image.PixelFormat = Imaging.PixelFormat.Format32bppPArgb Then
                Dim bmpData As System.Drawing.Imaging.BitmapData = Input_Image.LockBits(New Rectangle(Point.Empty, Input_Image.Size), Imaging.ImageLockMode.ReadOnly, Input_Image.PixelFormat)
                ' The byte buffer is reused, sized to width*height*4 and filled from Scan0. The
                ' indexing below treats each row as exactly width*4 bytes.
                ReDim Preserve PngFileBuffer(Input_Image.Width * Input_Image.Height * 4 - 1)
                System.Runtime.InteropServices.Marshal.Copy(bmpData.Scan0, PngFileBuffer, 0, PngFileBuffer.Length)

                Dim x, y As Integer

                For y = 0 To Input_Image.Height - 1
                    ' Messages are processed once per row to keep the window responsive while a
                    ' large image is scanned.
                    Application.DoEvents()
                    For x = 0 To Input_Image.Width - 1
                        ' Pixels are stored in memory as B, G, R, A, so alpha is at offset 3. For
                        ' example, pixel (2,1) in a 10-pixel-wide image starts at (1*10+2)*4 = 48,
                        ' with alpha at 51.
                        Dim A As Byte = PngFileBuffer((y * Input_Image.Width + x) * 4 + 3)
                        Dim r As Byte = PngFileBuffer((y * Input_Image.Width + x) * 4 + 2)
                        Dim g As Byte = PngFileBuffer((y * Input_Image.Width + x) * 4 + 1)
                        Dim b As Byte = PngFileBuffer((y * Input_Image.Width + x) * 4 + 0)
                        ' The first pixel that is not fully opaque stops the scan, and its
                        ' coordinates and ARGB values are logged.
                        If A < 255 Then
                            Log.Put(FileNameOnly & " has alpha chunnel.")
                            Log.Put("(X,Y) ARGB = " & x.ToString & "," & y.ToString & "," & A.ToString & "," & r.ToString & "," & g.ToString & "," & b.ToString)
                            Return 1
                        End If
                    Next x
                Next y
            End If
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' Processes the dropped paths one after another. The text box is disabled and recolored while
    ''' work runs, and both settings are restored after the last file.
    ''' </summary>
    Private Sub TextBox4_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TextBox4.DragDrop
        Dim XmlText, PngFoundFileName, JpgTempName, NewPathFileName As String
        Dim convflag As Integer
        Dim media_path As String
        Dim relsfiles(), PngFoundFiles() As String
        Dim i As Integer
        Dim OldBackColor As System.Drawing.Color

        TextBox4.Enabled = False

        Dim FilePath As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop, False), String())
        OldBackColor = TextBox4.BackColor
        TextBox4.BackColor = frmMain.BackColor

        For Each s As String In FilePath
            Application.DoEvents()
            ' The working zip and extract folder have fixed names beside each source file. They
            ' are cleared before use and again at NextFile after every file.
            Dim extractfile As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(s), "~OfficeJPGconvTemp.zip")
            Dim extractdir As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(s), "~OfficeJPGconvExtract")
            Dim content_types_file As String = System.IO.Path.Combine(extractdir, "[Content_Types].xml")
            Dim origin_ext As String = s.Substring(s.Length - 4).ToLower
            convflag = 0
            If IO.File.Exists(s) Then
                Log.Put("=====")
                Log.Put(s)
                ' The last five characters of the path are compared case-insensitively against the
                ' six supported extensions.
                If s.Substring(s.Length - 5).ToLower <> ".xlsx" And s.Substring(s.Length - 5).ToLower <> ".xlsm" And s.Substring(s.Length - 5).ToLower <> ".pptx" And s.Substring(s.Length - 5).ToLower <> ".pptm" And s.Substring(s.Length - 5).ToLower <> ".docx" And s.Substring(s.Length - 5).ToLower <> ".docm" Then
                    Log.Put("office2007 ファイル以外には対応していません。")
                Else
                    Log.Put("解析中です。")
                    Application.DoEvents()
                    Try
                        ' The file is copied to a .zip path for ZipFile to open. The original
                        ' stays untouched until the repacked file is moved into its place.
                        File.Delete(extractfile)
                        File.Copy(s, extractfile)
                        If Directory.Exists(extractdir) Then
                            Log.DebugPut("作業用フォルダが存在します。削除します。")
                            Directory.Delete(extractdir, True)
                        Else
                            Log.DebugPut("作業用フォルダが存在しません。")
                        End If
                        Try
                            Directory.CreateDirectory(extractdir)
                        Catch ex As Exception
                            Log.Put("作業用フォルダの作成に失敗しました。")
                            ' Jumps straight to the per-file cleanup at NextFile.
                            GoTo NextFile
                        End Try
                        Application.DoEvents()
                        ' Entry names are decoded with the shift_jis encoding, and the same
                        ' encoding is used again when repacking.
                        System.IO.Compression.ZipFile.ExtractToDirectory(extractfile, extractdir, System.Text.Encoding.GetEncoding("shift_jis"))
                        Application.DoEvents()

                        ' Without [Content_Types].xml the archive is not treated as an Office
                        ' package. Exit Try skips to the cleanup at NextFile.
                        If Not IO.File.Exists(content_types_file) Then
                            Try
                                File.Delete(extractfile)
                                Directory.Delete(extractdir, True)
                            Catch ex As Exception

                            End Try
                            Log.Put("対象ファイルの解析ができません。")
                            Log.Put("作業を終了します。")
                            Exit Try
                        End If

                        ' The three folders xl/media, ppt/media and word/media are checked in that
                        ' order, and only the first one that exists is processed. Only *.png files
                        ' in it are considered.
                        If Directory.Exists(System.IO.Path.Combine(extractdir, "xl", "media")) Then
                            media_path = System.IO.Path.Combine(extractdir, "xl", "media")
                            PngFoundFiles = Directory.GetFiles(media_path, "*.png")  'ワイルドカード指定で該当ファイル一覧をString配列で取得
                        ElseIf Directory.Exists(System.IO.Path.Combine(extractdir, "ppt", "media")) Then
                            media_path = System.IO.Path.Combine(extractdir, "ppt", "media")
                            PngFoundFiles = Directory.GetFiles(media_path, "*.png")  'ワイルドカード指定で該当ファイル一覧をString配列で取得
                        ElseIf Directory.Exists(System.IO.Path.Combine(extractdir, "word", "media")) Then
                            media_path = System.IO.Path.Combine(extractdir, "word", "media")
                            PngFoundFiles = Directory.GetFiles(media_path, "*.png")  'ワイルドカード指定で該当ファイル一覧をString配列で取得
                        Else
                            Try
                                File.Delete(extractfile)
                                Directory.Delete(extractdir, True)
                            Catch ex As Exception

                            End Try
                            Log.Put("対象ファイルの中にPNG/BMPファイルがありません。")
                            Log.Put("作業を終了します。")
                            Exit Try
                        End If

                        ' Every .rels file in the package is collected once, since any of them may
                        ' reference a media file by name.
                        relsfiles = Directory.GetFiles(extractdir, "*.rels", SearchOption.AllDirectories)  'ワイルドカード指定で該当ファイル一覧をString配列で取得

                        For Each PngFoundFileName In PngFoundFiles  'PNGを一個づつチェック
                            Dim FoundFileNames() As String = Split(PngFoundFileName, System.IO.Path.DirectorySeparatorChar)
                            Dim FoundFileNameOnly As String = FoundFileNames(FoundFileNames.Length - 1)
                            Log.Put("---")
                            Log.Put(FoundFileNameOnly)
                            Dim OldSize As Long = New FileInfo(PngFoundFileName).Length

                            ' PNG files under 1024 bytes are skipped without conversion.
                            If OldSize < 1024 Then
                                Log.Put("This PNG is too small.")
                            Else
                                Log.DebugPut(PngFoundFileName)
                                Log.DebugPut(OldSize.ToString)

                                ' No separator is added, so for a media_path ending in xl\media
                                ' the temporary file becomes xl\media~OfficeJPGConvtemp.jpg in the
                                ' parent folder.
                                JpgTempName = media_path & "~OfficeJPGConvtemp.jpg"

                                Try
                                    File.Delete(JpgTempName)
                                    ' Continue For moves to the next PNG. Any exception while
                                    ' loading or saving the image deletes the temporary JPEG and
                                    ' also moves on.
                                    If 1 = PngTransLayerCheck(PngFoundFileName) Then Continue For
                                    Using Input_Image As New Bitmap(PngFoundFileName)
                                        Input_Image.Save(JpgTempName, Imaging.ImageFormat.Jpeg)
                                        Input_Image.Dispose()
                                    End Using
                                Catch
                                    File.Delete(JpgTempName)
                                    Continue For
                                End Try
                                Dim NewSize As Long = New FileInfo(JpgTempName).Length
                                ' A PNG is replaced only if its JPEG is at most 80% of its size.
                                ' For example, a 10,000-byte PNG is replaced only by a JPEG of
                                ' 8,000 bytes or less.
                                If NewSize <= OldSize * 0.8 Then
                                    ' The PNG is deleted first so that its base name is free for
                                    ' the .jpeg file.
                                    File.Delete(PngFoundFileName)
                                    NewPathFileName = ""
                                    ' Tries name.jpeg first, then name(0).jpeg, name(1).jpeg and
                                    ' so on. File.Move throws when the target exists, so the first
                                    ' free name is kept. For example, image1.png becomes
                                    ' image1.jpeg, or image1(0).jpeg if image1.jpeg already
                                    ' exists.
                                    For i = 0 To 9999
                                        If 0 = i Then
                                            NewPathFileName = PngFoundFileName.Substring(0, PngFoundFileName.Length - 4) & ".jpeg"
                                        Else
                                            NewPathFileName = PngFoundFileName.Substring(0, PngFoundFileName.Length - 4) & "(" & (i - 1).ToString & ").jpeg"
                                        End If
                                        Try
                                            File.Move(JpgTempName, NewPathFileName)
                                            Exit For
                                        Catch

                                        End Try
                                    Next i
                                    Dim JpgFileNames() As String = Split(NewPathFileName, System.IO.Path.DirectorySeparatorChar)
                                    Dim JpgFileNameOnly As String = JpgFileNames(JpgFileNames.Length - 1)
                                    Log.Put(FoundFileNameOnly & " was converted to " & JpgFileNameOnly)

                                    convflag = convflag + 1
                                    Application.DoEvents()
                                    ' Each .rels file is read as UTF-8, every plain-text
                                    ' occurrence of the old file name is replaced with the new
                                    ' one, and the file is written back as UTF-8 without a BOM.
                                    ' Files that do not contain the name are left unwritten.
                                    For Each relspathfile As String In relsfiles
                                        XmlText = String.Empty
                                        Using MyStreamReader As New StreamReader(relspathfile, System.Text.Encoding.UTF8)
                                            XmlText = MyStreamReader.ReadToEnd()
                                        End Using
                                        If InStr(XmlText, FoundFileNameOnly) Then
                                            XmlText = Replace(XmlText, FoundFileNameOnly, JpgFileNameOnly)
                                            Using MyStreamWriter As New StreamWriter(relspathfile, False, New System.Text.UTF8Encoding(False))
                                                MyStreamWriter.Write(XmlText)
                                            End Using
                                        End If
                                    Next
                                    ' After a successful move nothing remains at JpgTempName.
                                    ' File.Delete does not throw for a missing file.
                                    File.Delete(JpgTempName)
                                Else
                                    Log.Put("JPG化してもサイズが小さくなりませんでした。")
                                    File.Delete(JpgTempName)
                                End If
                            End If
                        Next
                        ' convflag counts the converted images. If it is zero, the original file
                        ' is left as it was.
                        If convflag = 0 Then
                            Log.Put("JPG化すべきデータはありませんでした。")
                            Exit Try
                        Else
                            XmlText = String.Empty
                            Using MyStreamReader As New StreamReader(content_types_file, System.Text.Encoding.UTF8)
                                XmlText = MyStreamReader.ReadToEnd()
                            End Using
                            ' A jpeg Default entry is inserted right after the xml Default entry,
                            ' but only if no jpeg Default is already present (checked
                            ' case-insensitively). Replace changes nothing if the xml entry is not
                            ' written exactly as in the pattern.
                            If InStr(XmlText.ToLower, "default extension=""jpeg""") = 0 Then
                                XmlText = Replace(XmlText, "<Default Extension=""xml"" ContentType=""application/xml""/>", "<Default Extension=""xml"" ContentType=""application/xml""/><Default Extension=""jpeg"" ContentType=""application/jpeg""/>")
                                Using MyStreamWriter As New StreamWriter(content_types_file, False, New System.Text.UTF8Encoding(False))
                                    MyStreamWriter.Write(XmlText)
                                End Using
                            End If
                            File.Delete(extractfile)
                            ' The package is repacked at the temporary zip path. Because the base
                            ' directory is not included, [Content_Types].xml stays at the archive
                            ' root.
                            System.IO.Compression.ZipFile.CreateFromDirectory(extractdir, extractfile, System.IO.Compression.CompressionLevel.Optimal, False, System.Text.Encoding.GetEncoding("shift_jis"))
                            ' The original is renamed to the first free name of the form
                            ' name(0).ext, name(1).ext and so on, up to 1000, and the new package
                            ' then takes its path. For example, Book.xlsx becomes Book(0).xlsx,
                            ' and the repacked file becomes Book.xlsx.
                            For i = 0 To 1000
                                Dim NewPathFileName2 As String = s.Substring(0, s.Length - 5) & "(" & i.ToString & ")" & s.Substring(s.Length - 5)
                                Try
                                    File.Move(s, NewPathFileName2)
                                    Exit For
                                Catch

                                End Try
                            Next i
                            File.Move(extractfile, s)
                            Log.Put("作業終了しました。")
                        End If
                    Catch ex As Exception
                        ' Any exception during the analysis of a file lands here, and the cleanup
                        ' at NextFile still runs afterwards.
                        Log.Put("対象ファイルの解析作業ができませんでした。")
                        Log.Put("作業を強制終了します。")
                    End Try
                End If
            End If
' Reached by every path for each file. It removes the temporary zip and the extract folder and
' ignores any errors.
NextFile:
            Try
                File.Delete(extractfile)
            Catch ex As Exception

            End Try
            Try
                Directory.Delete(extractdir, True)
            Catch ex As Exception

            End Try
            WaitTickCount(100)
        Next
        TextBox4.Enabled = True
        TextBox4.BackColor = OldBackColor
    End Sub
End Class
