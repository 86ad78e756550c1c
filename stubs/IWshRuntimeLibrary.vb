' STAND-IN for the Windows Script Host COM library (IWshRuntimeLibrary), which no package registry
' serves and which needs COM. It holds only the members MainWindowModel.CreateShortCut calls. Save
' writes a Windows shell link (.lnk, in the published [MS-SHLLINK] layout) at the path given to
' CreateShortcut, with the target, arguments, working directory, icon and window style.
Namespace Global.IWshRuntimeLibrary

    Public Class WshShell
        Public Function CreateShortcut(PathLink As String) As Object
            Return New IWshShortcut(PathLink)
        End Function
    End Class

    Public Class IWshShortcut
        Private ReadOnly sPathLink As String
        Public Property TargetPath As String
        Public Property Arguments As String
        Public Property WorkingDirectory As String
        ''' <summary>
        ''' "file, index", as Windows Script Host takes it.
        ''' </summary>
        Public Property IconLocation As String
        ''' <summary>
        ''' 1 normal, 3 maximized, 7 minimized.
        ''' </summary>
        Public Property WindowStyle As Integer

        Friend Sub New(PathLink As String)
            sPathLink = PathLink
        End Sub

        Public Sub Save()
            Dim sIconFile As String = If(IconLocation, "")
            Dim nIconIndex As Integer
            Dim nComma As Integer = sIconFile.LastIndexOf(","c)
            If nComma >= 0 Then
                nIconIndex = CInt(sIconFile.Substring(nComma + 1))
                sIconFile = sIconFile.Substring(0, nComma).Trim
            End If
            Dim sTarget As String = If(TargetPath, "")
            Dim aAnsiPath As Byte() = Text.Encoding.Default.GetBytes(sTarget & vbNullChar)
            Dim aUnicodePath As Byte() = Text.Encoding.Unicode.GetBytes(sTarget & vbNullChar)
            Const HeaderSize As Integer = &H24, VolumeIdSize As Integer = &H11
            Dim nLocalBasePath As Integer = HeaderSize + VolumeIdSize
            Dim nSuffix As Integer = nLocalBasePath + aAnsiPath.Length
            Dim nUnicodePath As Integer = nSuffix + 1
            Dim nUnicodeSuffix As Integer = nUnicodePath + aUnicodePath.Length
            Using oWriter As New IO.BinaryWriter(IO.File.Create(sPathLink))
                ' ShellLinkHeader: size, CLSID, flags (HasLinkInfo, HasWorkingDir, HasArguments,
                ' HasIconLocation, IsUnicode), attributes, three times, file size, icon index,
                ' show command, hot key and reserved fields.
                oWriter.Write(&H4C)
                oWriter.Write(New Guid("00021401-0000-0000-C000-000000000046").ToByteArray)
                oWriter.Write(&HF2)
                oWriter.Write(New Byte(4 + 8 * 3 + 4 - 1) {})
                oWriter.Write(nIconIndex)
                oWriter.Write(WindowStyle)
                oWriter.Write(New Byte(2 + 2 + 4 + 4 - 1) {})
                ' LinkInfo: the target as a local path (ANSI and Unicode) on a fixed drive.
                oWriter.Write(nUnicodeSuffix + 2)
                oWriter.Write(HeaderSize)
                oWriter.Write(1)
                oWriter.Write(HeaderSize)
                oWriter.Write(nLocalBasePath)
                oWriter.Write(0)
                oWriter.Write(nSuffix)
                oWriter.Write(nUnicodePath)
                oWriter.Write(nUnicodeSuffix)
                oWriter.Write(VolumeIdSize)
                oWriter.Write(3)
                oWriter.Write(0)
                oWriter.Write(&H10)
                oWriter.Write(CByte(0))
                oWriter.Write(aAnsiPath)
                oWriter.Write(CByte(0))
                oWriter.Write(aUnicodePath)
                oWriter.Write(CShort(0))
                ' StringData, each a character count and UTF-16 text, then the terminal block.
                For Each sData As String In {WorkingDirectory, Arguments, sIconFile}
                    sData = If(sData, "")
                    oWriter.Write(CShort(sData.Length))
                    oWriter.Write(Text.Encoding.Unicode.GetBytes(sData))
                Next
                oWriter.Write(0)
            End Using
        End Sub
    End Class
End Namespace
