' Turns text or a DataSet into raw deflate bytes and back again. Compress encodes a string as
' UTF-8, or writes a DataSet as XML with its inline schema, and deflates the result in memory.
' DeCompressToByteArray inflates the input in BUFFER_SIZE chunks and joins them into one array.
' DeCompressToString decodes that array as UTF-8. DeCompressToDataSet repeats the same chunk loop,
' then reads the XML and schema back into a new DataSet.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports System.Text
Imports System
Imports System.Data
Imports System.Data.DataTable

Namespace Support
Public Class Compression

#Region "Constants"

    ''' <summary>
    ''' Chunk size for every read from a decompression stream; a read may return fewer bytes than
    ''' this.
    ''' </summary>
    Private Const BUFFER_SIZE As Integer = 8196

#End Region

    ''' <summary>
    ''' Output is raw deflate with no gzip header. Read it with the DeCompress functions in this
    ''' class, not DocumentCompresssion.DecompressStream.
    ''' </summary>
    Public Shared Function Compress(ByVal pstrXML As String) As Byte()
        Dim l_arrXML() As Byte = UTF8Encoding.UTF8.GetBytes(pstrXML)
        Dim l_objMS As New MemoryStream
        Dim l_objCS As New DeflateStream(l_objMS, CompressionMode.Compress)
        l_objCS.Write(l_arrXML, 0, l_arrXML.Length)
        l_objCS.Flush()
        ' Closing the deflate stream writes its final block into the MemoryStream, so ToArray must
        ' come after this or the output is cut short.
        l_objCS.Close()
        Return l_objMS.ToArray
    End Function

    Public Shared Function Compress(ByVal pobjDS As DataSet) As Byte()
        Dim l_objMS_Inter As New MemoryStream
        Dim l_objMS As New MemoryStream
        Dim l_objCS As New DeflateStream(l_objMS, CompressionMode.Compress)
        pobjDS.RemotingFormat = SerializationFormat.Binary
        ' WriteSchema puts the table schema into the XML so that DeCompressToDataSet can rebuild
        ' the columns with ReadSchema.
        pobjDS.WriteXml(l_objMS_Inter, XmlWriteMode.WriteSchema)
        Dim l_arrXML() As Byte = l_objMS_Inter.ToArray
        l_objCS.Write(l_arrXML, 0, l_arrXML.Length)
        l_objCS.Flush()
        l_objCS.Close()
        Return l_objMS.ToArray
    End Function

    ''' <summary>
    ''' DECOMPRESS BYTE_ARRAY TO BYTE_ARRAY
    ''' </summary>
    Public Shared Function DeCompressToByteArray(ByVal parrXML() As Byte) As Byte()
        Dim l_intRead As Integer = 0
        Dim l_intReadTotal As Integer = 0
        Dim l_arrBuff() As Byte = New Byte(BUFFER_SIZE - 1) {}
        Dim l_objAL As New ArrayList
        Dim l_objMS As New MemoryStream(parrXML)
        Dim l_objDEC As New DeflateStream(l_objMS, CompressionMode.Decompress)
        Dim l_arrBuffTmp() As Byte = Nothing
        l_intRead = l_objDEC.Read(l_arrBuff, 0, BUFFER_SIZE)
        While l_intRead > 0
            ' A full buffer is stored as is and a fresh one is allocated, since the next Read
            ' would overwrite it. A short read is copied into an array of exactly l_intRead bytes.
            ' For example, reads of 8196, 8196 and 3608 bytes leave three arrays totalling 20000.
            If l_intRead = BUFFER_SIZE Then
                l_objAL.Add(l_arrBuff)
                l_arrBuff = New Byte(BUFFER_SIZE - 1) {}
            Else
                ReDim l_arrBuffTmp(l_intRead - 1)
                Array.Copy(l_arrBuff, 0, l_arrBuffTmp, 0, l_intRead)
                l_objAL.Add(l_arrBuffTmp)
            End If
            l_intReadTotal += l_intRead
            l_intRead = l_objDEC.Read(l_arrBuff, 0, BUFFER_SIZE)
        End While
        ' When nothing was decompressed the total is 0, and this declares an empty array, so an
        ' empty string passed to Compress comes back empty.
        Dim l_arrReturn(l_intReadTotal - 1) As Byte
        l_intRead = 0
        ' Chunks are copied in read order, and l_intRead is reused as the write offset.
        For Each l_arrBytes() As Byte In l_objAL
            Array.Copy(l_arrBytes, 0, l_arrReturn, l_intRead, l_arrBytes.Length)
            l_intRead += l_arrBytes.Length
        Next
        Return l_arrReturn
    End Function

    ''' <summary>
    ''' DECOMPRESS BYTE_ARRAY TO STRING
    ''' </summary>
    Public Shared Function DeCompressToString(ByVal parrXML() As Byte) As String

        Dim l_arrBytes() As Byte = DeCompressToByteArray(parrXML)
        Return UTF8Encoding.UTF8.GetString(l_arrBytes)

    End Function

    ''' <summary>
    ''' DECOMPRESS BYTE_ARRAY TO DATASET
    ''' </summary>
    Public Shared Function DeCompressToDataSet(ByRef parrBytes As Byte()) As DataSet

        'get  byte buffer 
        Dim l_intRead As Integer = 0
        Dim l_intReadTotal As Integer = 0
        Dim l_arrBuff() As Byte = New Byte(BUFFER_SIZE - 1) {}
        Dim l_objAL As New ArrayList
        Dim l_objDataSet As New DataSet
        'create decompressing stream
        Dim l_stream As New IO.MemoryStream(parrBytes)
        ' Passing True leaves l_stream open when the deflate stream is closed below.
        Dim l_streamCompacted As New DeflateStream(l_stream, CompressionMode.Decompress, True)
        l_stream.Seek(0, IO.SeekOrigin.Begin)
        l_intRead = l_streamCompacted.Read(l_arrBuff, 0, BUFFER_SIZE)
        Dim l_arrBuffTmp() As Byte = Nothing
        While l_intRead > 0
            If l_intRead = BUFFER_SIZE Then
                l_objAL.Add(l_arrBuff)
                l_arrBuff = New Byte(BUFFER_SIZE - 1) {}
            Else
                ReDim l_arrBuffTmp(l_intRead - 1)
                Array.Copy(l_arrBuff, 0, l_arrBuffTmp, 0, l_intRead)
                l_objAL.Add(l_arrBuffTmp)
            End If
            l_intReadTotal += l_intRead
            l_intRead = l_streamCompacted.Read(l_arrBuff, 0, BUFFER_SIZE)
        End While
        'Fill the read bytes on a single array
        Dim l_arrBytesDS(l_intReadTotal - 1) As Byte
        l_intRead = 0
        For Each l_arrBytes() As Byte In l_objAL
            Array.Copy(l_arrBytes, 0, l_arrBytesDS, l_intRead, l_arrBytes.Length)
            l_intRead += l_arrBytes.Length
        Next
        l_streamCompacted.Flush()
        l_streamCompacted.Close()
        'Read the DataSet back from its XML form
        Dim l_streamXml As New IO.MemoryStream(l_arrBytesDS)

        Dim l_settings As New XmlReaderSettings
        ' DTDs are rejected and no resolver is set, so a document carrying a DTD makes the reader
        ' throw and external references are not fetched.
        l_settings.DtdProcessing = DtdProcessing.Prohibit
        l_settings.XmlResolver = Nothing
        l_streamXml.Seek(0, IO.SeekOrigin.Begin)
        l_objDataSet.RemotingFormat = SerializationFormat.Binary

        Using l_reader As XmlReader = XmlReader.Create(l_streamXml, l_settings)
            l_objDataSet.ReadXml(l_reader, XmlReadMode.ReadSchema)
        End Using
        Return l_objDataSet
    End Function

End Class
End Namespace
