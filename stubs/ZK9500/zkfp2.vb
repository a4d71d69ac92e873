' Stand-in for libzkfpcsharp.dll, the managed library of the ZK9500 USB fingerprint reader (it drives the reader through
' Windows-only native drivers). 003 loads it at run time with Assembly.LoadFrom and calls libzkfpcsharp.zkfp2 by
' reflection. This reader is a folder: the ZK9500_READER_DIR environment variable, else "zk9500-reader" beside the
' program. The reader counts as plugged in while the folder exists. Each line of "fingers.txt" in it is a finger placed
' on the sensor, written as its template in Base64; AcquireFingerprint takes the first line and returns that template
' with a grey image drawn from it.
' Matching: the score is the share of equal bytes at the same place in both templates times 1000, and 0 (no match)
' when less than half of them are equal.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace libzkfpcsharp

    Public Class zkfp2

        Private Const ImageWidth As Integer = 300
        Private Const ImageHeight As Integer = 400
        Private Const NoFingerPlaced As Integer = -8
        Private Const NoReader As Integer = -3

        Private Shared ReadOnly OpenHandles As New List(Of IntPtr)

        Private Shared Function ReaderFolder() As String
            Dim folder As String = Environment.GetEnvironmentVariable("ZK9500_READER_DIR")
            If String.IsNullOrWhiteSpace(folder) Then folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "zk9500-reader")
            Return folder
        End Function

        Public Shared Function Init() As Integer
            Return 0
        End Function

        Public Shared Function Terminate() As Integer
            SyncLock OpenHandles
                For Each handle As IntPtr In OpenHandles
                    Marshal.FreeHGlobal(handle)
                Next
                OpenHandles.Clear()
            End SyncLock
            Return 0
        End Function

        Public Shared Function GetDeviceCount() As Integer
            Return If(Directory.Exists(ReaderFolder()), 1, 0)
        End Function

        Public Shared Function OpenDevice(index As Integer) As IntPtr
            If index <> 0 OrElse GetDeviceCount() = 0 Then Return IntPtr.Zero
            Return NewHandle()
        End Function

        Public Shared Function CloseDevice(deviceHandle As IntPtr) As Integer
            Return FreeHandle(deviceHandle)
        End Function

        ''' <summary>Parameter 1 is the image width and 2 the image height, four bytes each.</summary>
        Public Shared Function GetParameters(deviceHandle As IntPtr, parameterCode As Integer, parameterValue As Byte(), ByRef valueSize As Integer) As Integer
            If Not IsOpen(deviceHandle) Then Return NoReader
            Dim value As Integer
            Select Case parameterCode
                Case 1 : value = ImageWidth
                Case 2 : value = ImageHeight
                Case Else : Return -1
            End Select
            Dim bytes As Byte() = BitConverter.GetBytes(value)
            If parameterValue Is Nothing OrElse parameterValue.Length < bytes.Length Then Return -1
            Array.Copy(bytes, parameterValue, bytes.Length)
            valueSize = bytes.Length
            Return 0
        End Function

        Public Shared Function AcquireFingerprint(deviceHandle As IntPtr, imageBuffer As Byte(), template As Byte(), ByRef templateSize As Integer) As Integer
            If Not IsOpen(deviceHandle) OrElse GetDeviceCount() = 0 Then Return NoReader
            Dim fingersFile As String = Path.Combine(ReaderFolder(), "fingers.txt")
            If Not File.Exists(fingersFile) Then Return NoFingerPlaced
            Dim lines As New List(Of String)(File.ReadAllLines(fingersFile))
            lines.RemoveAll(Function(l) l.Trim() = "")
            If lines.Count = 0 Then Return NoFingerPlaced
            Dim placed As Byte() = Convert.FromBase64String(lines(0).Trim())
            lines.RemoveAt(0)
            File.WriteAllLines(fingersFile, lines)
            If placed.Length = 0 OrElse template Is Nothing OrElse placed.Length > template.Length Then Return -1

            Array.Copy(placed, template, placed.Length)
            templateSize = placed.Length
            If imageBuffer IsNot Nothing Then
                For i As Integer = 0 To Math.Min(imageBuffer.Length, ImageWidth * ImageHeight) - 1
                    imageBuffer(i) = CByte(255 - placed(((i Mod ImageWidth) + (i \ ImageWidth)) Mod placed.Length) \ 2)
                Next
            End If
            Return 0
        End Function

        Public Shared Function DBInit() As IntPtr
            Return NewHandle()
        End Function

        Public Shared Function DBFree(dbHandle As IntPtr) As Integer
            Return FreeHandle(dbHandle)
        End Function

        Public Shared Function DBMatch(dbHandle As IntPtr, firstTemplate As Byte(), secondTemplate As Byte()) As Integer
            If Not IsOpen(dbHandle) Then Return NoReader
            If firstTemplate Is Nothing OrElse secondTemplate Is Nothing OrElse firstTemplate.Length = 0 OrElse secondTemplate.Length = 0 Then Return 0
            Dim equalCount As Integer = 0
            For i As Integer = 0 To Math.Min(firstTemplate.Length, secondTemplate.Length) - 1
                If firstTemplate(i) = secondTemplate(i) Then equalCount += 1
            Next
            Dim longer As Integer = Math.Max(firstTemplate.Length, secondTemplate.Length)
            If equalCount * 2 < longer Then Return 0
            Return CInt(Math.Round(equalCount * 1000.0 / longer))
        End Function

        ''' <summary>The same match; the work buffer the caller passes is not needed here.</summary>
        Public Shared Function DBMatch(dbHandle As IntPtr, firstTemplate As Byte(), secondTemplate As Byte(), workBuffer As IntPtr, workBufferSize As Integer) As Integer
            Return DBMatch(dbHandle, firstTemplate, secondTemplate)
        End Function

        Private Shared Function NewHandle() As IntPtr
            Dim handle As IntPtr = Marshal.AllocHGlobal(1)
            SyncLock OpenHandles
                OpenHandles.Add(handle)
            End SyncLock
            Return handle
        End Function

        Private Shared Function FreeHandle(handle As IntPtr) As Integer
            SyncLock OpenHandles
                If Not OpenHandles.Remove(handle) Then Return -1
            End SyncLock
            Marshal.FreeHGlobal(handle)
            Return 0
        End Function

        Private Shared Function IsOpen(handle As IntPtr) As Boolean
            SyncLock OpenHandles
                Return OpenHandles.Contains(handle)
            End SyncLock
        End Function

    End Class

End Namespace
