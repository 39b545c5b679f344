''' <summary>
''' Static helpers that create a directory if it is missing, find embedded manifest resources by
''' file name and open them as streams rewound to the start, and read a whole stream into bytes or
''' text. Every resource-stream function first calls GetEmbadedResourceFullName to turn a short file
''' name into a full manifest name, then asks the assembly for that stream. The functions differ
''' only in which assembly they search and whether a miss throws or returns Nothing. The private
''' constructor keeps callers from creating instances.
''' </summary>
Public Class Helpers
    Private Sub New()
        ' static class... not instantiable
    End Sub

    Public Shared Sub CreateFolderRecursive(path As String)
        If Not (IO.Directory.Exists(path)) Then
            ' CreateDirectory also creates any missing parent folders, so one call builds a whole
            ' nested path.
            IO.Directory.CreateDirectory(path)
        End If
    End Sub

    Private Shared Function GetEmbadedResourceFullName(assembly As Reflection.Assembly, respath As String) As String
        ' Matching "." plus respath at the end, ignoring case, finds "AlreLor.Resources.logo.png"
        ' for "logo.png" but not "AlreLor.Resources.xlogo.png"; when several names match the first
        ' in manifest order wins, and no match gives Nothing.
        Dim resourceName As String = assembly.GetManifestResourceNames().FirstOrDefault(Function(s) (s.EndsWith("." & respath, StringComparison.OrdinalIgnoreCase)))
        Return resourceName
    End Function

    Public Shared Function GetAssemblyResourceStream(assembl As Reflection.Assembly, EmbededResourcefileName As String, Optional bThrowExceptionIfNotFound As Boolean = True) As IO.Stream
        If (assembl Is Nothing) Then
            ' bThrowExceptionIfNotFound covers only a null assembly or no matching name; a matched
            ' name whose stream comes back Nothing always throws.
            If (bThrowExceptionIfNotFound) Then
                Throw New NullReferenceException("Assembly argument is null in GetAssemblyResourceStream")
            Else
                Return Nothing
            End If
        End If
        Dim resource As String = GetEmbadedResourceFullName(assembl, EmbededResourcefileName)
        If (String.IsNullOrEmpty(resource)) Then
            If (bThrowExceptionIfNotFound) Then
                Throw New Resources.MissingManifestResourceException("Can't find embedded resource in entry or calling assembly " & assembl.FullName & ": " & EmbededResourcefileName)
            Else
                Return Nothing
            End If
        End If

        Dim myStream As IO.Stream = assembl.GetManifestResourceStream(resource)
        If (myStream Is Nothing) Then
            Throw New Resources.MissingManifestResourceException("Missing resource file in assembly " & assembl.FullName & ": " & EmbededResourcefileName)
        End If
        ' Rewinds the stream so callers always read from the first byte.
        myStream.Seek(0, System.IO.SeekOrigin.Begin)

        Return myStream

    End Function

    Public Shared Function GetEntryOrCallingAssemblyResourceStream(EmbededResourcefileName As String, Optional bThrowExceptionIfNotFound As Boolean = True) As IO.Stream
        ' GetEntryAssembly returns Nothing when the process was not started from a managed
        ' executable, so the caller's assembly is used in its place.
        Dim assembl As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
        If (assembl Is Nothing) Then assembl = Reflection.Assembly.GetCallingAssembly()
        Dim resource As String = GetEmbadedResourceFullName(assembl, EmbededResourcefileName)
        If (String.IsNullOrEmpty(resource)) Then

            ' A second search in the assembly that called this helper; when the entry assembly was
            ' Nothing this repeats the same search.
            assembl = Reflection.Assembly.GetCallingAssembly()
            resource = GetEmbadedResourceFullName(assembl, EmbededResourcefileName)
        End If
        If (String.IsNullOrEmpty(resource)) Then
            ' The exception message names the last assembly searched, which is the calling one.
            If (bThrowExceptionIfNotFound) Then
                Throw New Resources.MissingManifestResourceException("Can't find embedded resource in entry or calling assembly " & assembl.FullName & ": " & EmbededResourcefileName)
            Else
                Return Nothing
            End If
        End If

        Dim myStream As IO.Stream = assembl.GetManifestResourceStream(resource)
        If (myStream Is Nothing) Then
            Throw New Resources.MissingManifestResourceException("Missing resource file in entry or calling assembly " & assembl.FullName & ": " & EmbededResourcefileName)
        End If
        myStream.Seek(0, System.IO.SeekOrigin.Begin)

        Return myStream

    End Function

    Public Shared Function GetCallingAssemblyResourceStream(EmbededResourcefileName As String) As IO.Stream
        Dim assembl As Reflection.Assembly = Reflection.Assembly.GetCallingAssembly()
        Dim resource As String = GetEmbadedResourceFullName(assembl, EmbededResourcefileName)
        If (String.IsNullOrEmpty(resource)) Then
            ' This variant has no option to suppress the error, so a missing resource always
            ' throws.
            Throw New Resources.MissingManifestResourceException("Can't find embedded resource in calling assembly " & assembl.FullName & ": " & EmbededResourcefileName)
        End If

        Dim myStream As IO.Stream = assembl.GetManifestResourceStream(resource)
        If (myStream Is Nothing) Then
            Throw New Resources.MissingManifestResourceException("Missing resource file in calling assembly " & assembl.FullName & ": " & EmbededResourcefileName)
        End If
        myStream.Seek(0, System.IO.SeekOrigin.Begin)

        Return myStream

    End Function

    Public Shared Function GetEntryAssemblyResourceStream(EmbededResourcefileName As String) As IO.Stream
        Dim assembl As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
        Dim resource As String = GetEmbadedResourceFullName(assembl, EmbededResourcefileName)
        If (String.IsNullOrEmpty(resource)) Then
            Throw New Resources.MissingManifestResourceException("Can't find embedded resource in entry assembly " & assembl.FullName & ": " & EmbededResourcefileName)
        End If

        Dim myStream As IO.Stream = assembl.GetManifestResourceStream(resource)
        If (myStream Is Nothing) Then
            Throw New Resources.MissingManifestResourceException("Missing resource file in entry assembly " & assembl.FullName & ": " & EmbededResourcefileName)
        End If
        myStream.Seek(0, System.IO.SeekOrigin.Begin)

        Return myStream

    End Function

    ''' <summary>
    ''' Reads from the stream's current position until Read returns 0, starting with a 4096-byte
    ''' buffer that doubles as needed, then trims the result to the bytes actually read; an empty
    ''' stream gives a zero-length array.
    ''' </summary>
    Public Shared Function ReadAllBytes(stream As System.IO.Stream) As Byte()
        ' Optimized the "read more data" scenario

        Dim dataBuffer As Byte() = New Byte(4096 - 1) {}
        Dim totalRead As Integer = 0

        Dim bytesRead As Integer = stream.Read(dataBuffer, totalRead, dataBuffer.Length - totalRead)
        Do While bytesRead > 0
            totalRead += bytesRead
            ' On a full buffer a single ReadByte probe decides whether to grow, so a stream of
            ' exactly 4096 bytes never doubles: ReadByte returns -1, the next Read asks for 0
            ' bytes and returns 0, and no trim copy is made.
            If (totalRead = dataBuffer.Length) Then
                ' Maybe we're at the end of the stream
                Dim nextByte As Integer = stream.ReadByte()
                If (nextByte <> -1) Then
                    ' No, we're not at the end of the stream
                    ' Expand the buffer 
                    Dim newBuffer As Byte() = New Byte(dataBuffer.Length * 2 - 1) {}
                    Buffer.BlockCopy(dataBuffer, 0, newBuffer, 0, dataBuffer.Length)
                    Buffer.SetByte(newBuffer, totalRead, CByte(nextByte))
                    dataBuffer = newBuffer
                    totalRead += 1
                End If
            End If
            ' Each Read appends at totalRead and asks only for the space left, so the data stays
            ' contiguous.
            bytesRead = stream.Read(dataBuffer, totalRead, dataBuffer.Length - totalRead)
        Loop

        ' Buffer is too long; trim it. Copy only what was filled
        If (dataBuffer.Length <> totalRead) Then
            ' Copies just the filled prefix, so the returned length equals totalRead.
            Dim returnBuffer As Byte() = New Byte(totalRead - 1) {}
            Buffer.BlockCopy(dataBuffer, 0, returnBuffer, 0, totalRead)
            dataBuffer = returnBuffer
        End If
        Return dataBuffer ' buffer is filled entire time, so its length should be totalRead
    End Function

    Public Shared Function ReadAllText(stream As System.IO.Stream) As String
        ' The reader is never disposed here, so this method does not close the stream; text is
        ' decoded from the current position with StreamReader's default encoding detection.
        Dim textReader As System.IO.TextReader = New System.IO.StreamReader(stream)

        Return textReader.ReadToEnd()
    End Function


End Class
