Imports System.IO
Imports System.IO.Compression
Imports System.Security.AccessControl

Namespace Support
Public Class DocumentCompresssion
    Public Shared AppPath As String = String.Empty

    ''' <summary>
    ''' Restores gzip data by writing it to a temporary file under AppPath and reading it back. The
    ''' file is removed before returning and again in Finally, so it is also cleaned up when
    ''' decompression throws.
    ''' </summary>
    Public Shared Function DecompressStream(ByVal data As Byte()) As Byte()
        ' AppPath is joined with no separator, so it must end with one. Both methods here use this
        ' same file name, so calls must not overlap.
        Dim TempFileName As String = AppPath + "tempstream_data.bin"

        Try
            ' Stays empty if the temporary file is not there after writing.
            Dim ReceivedBytes As Byte() = New Byte(-1) {}
            'create a DirectorySecurity object that is
            'used to grant permissions when the product is used
            Try
                ' Any failure reading or building the access rule is ignored, and the method goes
                ' on.
                Dim securityFix As DirectorySecurity = Directory.GetAccessControl(AppPath)

                'access rule for the current user
                Dim accRule As New FileSystemAccessRule(Environment.UserDomainName & "\" & Environment.UserName, FileSystemRights.FullControl, AccessControlType.Allow)
                securityFix.AddAccessRule(accRule)
            Catch ex As Exception

            End Try

            Using input As MemoryStream = New MemoryStream(data)
                Using output As FileStream = File.Create(TempFileName)

                    ' ' ' Create a decompression stream pointing to the input stream.
                    Using gzip As New GZipStream(input, CompressionMode.Decompress)
                        ' ' ' Use the prepared buffer and write all blocks that are read.
                        CopyStream(gzip, output)
                        ' All decompressed bytes are already written by CopyStream, so closing the
                        ' file first loses nothing.
                        output.Close()
                        gzip.Close()
                        input.Close()
                    End Using
                End Using
            End Using

            ' Runs only after the Using blocks have closed the file, so every byte is on disk
            ' before it is read.
            If File.Exists(TempFileName) = True Then
                'read the bytes of file
                ReceivedBytes = File.ReadAllBytes(TempFileName)
            End If

            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            Try
                'delete temp file
                If File.Exists(TempFileName) = True Then
                    File.Delete(TempFileName)
                End If
            Catch ex As Exception
                Try
                    ' Clears attributes such as read-only, which can make the first Delete fail,
                    ' and tries once more.
                    File.SetAttributes(TempFileName, FileAttributes.Normal)
                    File.Delete(TempFileName)
                Catch ex2 As Exception
                    Debug.Write(ex2.Message)
                End Try
                Debug.Write(ex.Message)
            End Try

            Return ReceivedBytes

        Catch ex As Exception
            Throw ex
        Finally

            ' Covers the exception path; on success the file is already gone and Exists is False.
            Try
                'delete temp file
                If File.Exists(TempFileName) = True Then
                    File.Delete(TempFileName)
                End If
            Catch ex As Exception
                Try
                    File.SetAttributes(TempFileName, FileAttributes.Normal)
                    File.Delete(TempFileName)
                Catch ex2 As Exception
                    Debug.Write(ex2.Message)
                End Try
                Debug.Write(ex.Message)
            End Try
        End Try

    End Function

    ''' <summary>
    ''' Read may return fewer bytes than asked, so only the count returned is written. Stops at the
    ''' first read of 0, which is end of stream.
    ''' </summary>
    Public Shared Sub CopyStream(ByVal input As Stream, ByVal output As Stream)
        ' ' ' Prepare variables.
        Dim buffer As Byte() = New Byte(32767) {}
        Dim read As Integer

        While True
            read = input.Read(buffer, 0, buffer.Length)
            ' ' ' Return if we have read nothing.
            If read <= 0 Then
                Return
            End If
            ' ' ' Write any read bytes to the output.
            output.Write(buffer, 0, read)
        End While
    End Sub

    ''' <summary>
    ''' Gzips the file at fileName through the same temporary file and returns the compressed bytes.
    ''' </summary>
    Public Shared Function CompressStream(ByVal fileName As String) As Byte()
        Dim TempFileName As String = AppPath + "tempstream_data.bin"

        Try
            Dim ReceivedBytes As Byte() = New Byte(-1) {}

            'create a DirectorySecurity object that is

            Try
                Dim securityFix As DirectorySecurity = Directory.GetAccessControl(AppPath)
                'access rule for the current user
                Dim accRule As New FileSystemAccessRule(Environment.UserDomainName & "\" & Environment.UserName, FileSystemRights.FullControl, AccessControlType.Allow)
                securityFix.AddAccessRule(accRule)
            Catch ex As Exception

            End Try


            ' ' ' Open the file as a FileStream object.
            Using input As FileStream = File.Open(fileName, FileMode.Open, FileAccess.Read)

                ' The gzip stream sits inside this block, so it is closed first and its trailer is
                ' written before the file is closed.
                Using output As FileStream = File.Create(TempFileName)

                    ' ' ' Create a compression stream pointing to the output stream.
                    Using gzip As New GZipStream(output, CompressionMode.Compress)

                        ' ' ' Copy the input file into the compression stream.
                        CopyStream(input, gzip)

                    End Using
                End Using
            End Using
            System.GC.Collect()

            ' The file is complete only here, after all three streams are closed.
            If File.Exists(TempFileName) = True Then
                'read the bytes of file
                ReceivedBytes = File.ReadAllBytes(TempFileName)

            End If
            Try
                'delete temp file
                If File.Exists(TempFileName) = True Then
                    File.Delete(TempFileName)
                End If
            Catch ex As Exception
                Try
                    File.SetAttributes(TempFileName, FileAttributes.Normal)
                    File.Delete(TempFileName)
                Catch ex2 As Exception
                    Debug.Write(ex2.Message)
                End Try
                Debug.Write(ex.Message)
            End Try
            Return ReceivedBytes
        Catch ex2 As Exception
            Throw ex2
        Finally
            Try
                'delete temp file
                If File.Exists(TempFileName) = True Then
                    File.Delete(TempFileName)
                End If
            Catch ex As Exception
                Try
                    File.SetAttributes(TempFileName, FileAttributes.Normal)
                    File.Delete(TempFileName)
                Catch ex2 As Exception
                    Debug.Write(ex2.Message)
                End Try
                Debug.Write(ex.Message)
            End Try
        End Try

    End Function

End Class
End Namespace
