Imports System.Math, System.IO, System.Runtime.InteropServices



Module Module1
    Public hSDC, hMDC, hBMP, hBMPOld As Integer
    Public oBackground As Bitmap

    Declare Function CreateCompatibleBitmap Lib "GDI32" (ByVal hDC As Integer, _
            ByVal nWidth As Integer, ByVal nHeight As Integer) As Integer

    Declare Function CreateDC Lib "gdi32" Alias "CreateDCA" (ByVal lpDriverName As String, _
            ByVal lpDeviceName As String, ByVal lpOutput As String, ByVal lpInitData As String) As Integer

    Declare Function CreateCompatibleDC Lib "GDI32" (ByVal hDC As Integer) As Integer

    Declare Function SelectObject Lib "GDI32" (ByVal hDC As Integer, _
            ByVal hObject As Integer) As Integer

    Declare Function GetDeviceCaps Lib "gdi32" (ByVal hdc As Integer, _
            ByVal nIndex As Integer) As Integer

    Declare Function BitBlt Lib "GDI32" (ByVal hDestDC As Integer, ByVal x As Integer, _
            ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, _
            ByVal hSrcDC As Integer, ByVal xSrc As Integer, ByVal ySrc As Integer, _
            ByVal op As Integer) As Integer


    <DllImport("kernel32.dll", EntryPoint:="Wow64DisableWow64FsRedirection")> _
    Public Function DisableWow64Redirection(ByRef output As IntPtr) As Boolean
    End Function


    <DllImport("kernel32.dll", EntryPoint:="Wow64RevertWow64FsRedirection")> _
    Public Function RevertWow64Redirection(ByRef handle As IntPtr) As Boolean
    End Function

    Sub Main()


        If My.Application.CommandLineArgs.Count = 1 Then
            If My.Application.CommandLineArgs.Item(0) <> "" Then

                If Left(My.Application.CommandLineArgs.Item(0), 3) = "OSK" Then

                    Dim osKeyboard As New Process
                    Dim processInfoKeyboard As New ProcessStartInfo
                    processInfoKeyboard.FileName = "OSK"
                    processInfoKeyboard.WorkingDirectory = "C:\Windows\System32"
                    Try
                        Dim oldvalue As IntPtr = Nothing
                        ' disable WOW64 fs redirection 
                        DisableWow64Redirection(oldvalue)
                        osKeyboard = System.Diagnostics.Process.Start(processInfoKeyboard)
                        'restore WOW64 fs redirection
                        RevertWow64Redirection(oldvalue)

                    Catch
                        osKeyboard = System.Diagnostics.Process.Start(processInfoKeyboard)

                    End Try

                Else
                    If Left(My.Application.CommandLineArgs.Item(0), 3) = "RUN" Then
                        Try
                            System.Diagnostics.Process.Start(My.Application.CommandLineArgs.Item(0).Substring(3))
                        Catch
                            Console.Write("Error")
                        End Try
                    Else

                        hSDC = CreateDC("DISPLAY", "", "", "")
                        hMDC = CreateCompatibleDC(hSDC)
                        hBMP = CreateCompatibleBitmap(hSDC, My.Computer.Screen.Bounds.Width, My.Computer.Screen.Bounds.Height)
                        hBMPOld = SelectObject(hMDC, hBMP)

                        BitBlt(hMDC, 0, 0, My.Computer.Screen.Bounds.Width, My.Computer.Screen.Bounds.Height, hSDC, 0, 0, CopyPixelOperation.SourceCopy)
                        hBMP = SelectObject(hMDC, hBMPOld)

                        oBackground = System.Drawing.Bitmap.FromHbitmap(New System.IntPtr(hBMP))
                        Try
                            oBackground.Save(My.Application.CommandLineArgs.Item(0), System.Drawing.Imaging.ImageFormat.Jpeg)
                            Console.Write("ImageReady " + My.Application.CommandLineArgs.Item(0))

                        Catch
                            Console.Write("Error")
                        End Try

                    End If

                End If
            End If


        Else

            Dim st As String
            hSDC = CreateDC("DISPLAY", "", "", "")
            hMDC = CreateCompatibleDC(hSDC)
            st = System.Windows.Forms.Application.StartupPath
            hBMP = CreateCompatibleBitmap(hSDC, My.Computer.Screen.Bounds.Width, My.Computer.Screen.Bounds.Height)
            hBMPOld = SelectObject(hMDC, hBMP)

            BitBlt(hMDC, 0, 0, My.Computer.Screen.Bounds.Width, My.Computer.Screen.Bounds.Height, hSDC, 0, 0, CopyPixelOperation.SourceCopy)
            hBMP = SelectObject(hMDC, hBMPOld)

            oBackground = System.Drawing.Bitmap.FromHbitmap(New System.IntPtr(hBMP))
            Try
                oBackground.Save(st & "\Screen.cap", System.Drawing.Imaging.ImageFormat.Jpeg)
                Console.Write("ImageReady")

            Catch
                Console.Write("Error")
            End Try

        End If

    End Sub

End Module
