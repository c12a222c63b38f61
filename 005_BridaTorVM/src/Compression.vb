Imports System.IO
Imports System.IO.Compression

''' <summary>
''' GZip compression of text, used to keep undo snapshots small.
''' </summary>
Public Module Compression

    ''' <summary>
    ''' Encodes the text as UTF-8 and GZip-compresses it; Unzip turns the result back into the same
    ''' text.
    ''' </summary>
    Public Function Zip(value As String) As Byte()
        Using output As New MemoryStream()
            Using gz As New GZipStream(output, CompressionMode.Compress)
                Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(value)
                gz.Write(bytes, 0, bytes.Length)
            End Using
            ' Runs only after the GZip stream is disposed, because that is when its last
            ' compressed block is written. ToArray still works on the MemoryStream once it is
            ' closed.
            Return output.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Input that is not GZip data throws InvalidDataException.
    ''' </summary>
    Public Function Unzip(data As Byte()) As String
        Using input As New MemoryStream(data)
            Using gz As New GZipStream(input, CompressionMode.Decompress)
                Using reader As New StreamReader(gz, Text.Encoding.UTF8)
                    Return reader.ReadToEnd()
                End Using
            End Using
        End Using
    End Function

End Module
