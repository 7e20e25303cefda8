''' <summary>
''' Overwrites each file named on the command line with zeros of its current length via
''' eDCryptFiles, and reports any path it cannot open.
''' </summary>
Module Example
    Sub Main(ByVal args As String())
        Dim files As New eDCrypt.eDCryptFiles()
        For Each path As String In args
            Dim stream = files.OpenFileForSecureOverwrite(path)
            If stream Is Nothing Then
                Console.WriteLine("cannot open " & path)
                Continue For
            End If
            Dim length As Long = stream.Length
            ' A new Byte array is zero-filled, so a length of 5 writes five zero bytes from the
            ' stream's start.
            stream.Write(New Byte(CInt(length) - 1) {}, 0, CInt(length))
            stream.Dispose()
            Console.WriteLine("overwrote " & length & " bytes of " & path)
        Next
        files.Dispose()
    End Sub
End Module
