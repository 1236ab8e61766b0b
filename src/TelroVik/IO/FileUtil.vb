Namespace TelroVik.IO
    ''' <summary>
    ''' Implements extra static functions for various
    ''' file related tasks.
    ''' </summary>
    ''' <remarks>For now, only implements some alternate
    ''' file existence procedures for determining or
    ''' requiring a case sensitive answer.</remarks>
    Public Module FileUtil

        ''' <summary>
        ''' Determines if a file exists or not, optionally
        ''' testing case sensitivity.
        ''' </summary>
        ''' <param name="Filename">The name of the file to test.</param>
        ''' <param name="CaseSensitive">Specifies if the name must
        ''' match by case.</param>
        ''' <returns>
        ''' True if a file with the same name exists and the name
        ''' matches by case, false otherwise.
        ''' </returns>
        ''' <remarks>
        ''' On Windows platforms, file names are not case-sensitive
        ''' (or at least not at the Windows level - a program can use
        ''' the file under any case by an actual application level
        ''' comparison. Thus, a file "stuff.txt" could be seen as equal
        ''' to "sTuFF.tXT" on Windows, even if the actual storage stuff
        ''' is different.
        ''' This function allows the calling code to determine if a file
        ''' exists since it can be a problem if a file is looked for with
        ''' a different case than in a case-sensitive filesystem.
        ''' </remarks>
        Public Function Exists(ByVal Filename As String, ByVal CaseSensitive As Boolean) As Boolean
            Dim BasicExistence As Boolean
            ' File.Exists returns False rather than throwing for Nothing, empty or invalid paths,
            ' for directories, and when access is denied.
            BasicExistence = System.IO.File.Exists(Filename)

            ' Without case checking the result is exactly that of File.Exists.
            If Not CaseSensitive Then
                ' We don't want a case sensitive comparison, so return
                ' the same result as File.Exists.
                Return BasicExistence
            End If

            ' If the file doesn't exist, then there
            ' obviously isn't a case sensitive version.
            ' If the file does exist, then we need to
            ' test it with a FileInfo.
            If Not BasicExistence Then
                Return False
            End If

            ' Get fileinfo and check it's name.
            Dim Info As System.IO.FileInfo
            ' FileInfo resolves a relative name against the current directory. Info.Name is the
            ' final name part as the caller spelled it.
            Info = New System.IO.FileInfo(Filename)

            ' Get an array of files with the same name but
            ' in a case-sensitive fasion.
            Dim Files() As System.IO.FileInfo
            ' The name is the search pattern, and Windows matches it without regard to case, so
            ' Files(0) carries the name as stored. Asking for "Stuff.TXT" when "stuff.txt" is
            ' stored passes File.Exists, but the names differ and the result is False.
            Files = Info.Directory.GetFiles(Info.Name, System.IO.SearchOption.TopDirectoryOnly)

            ' Each name has been defined case-sensitively, so there
            ' should be only one with any particular hash/name.
            System.Diagnostics.Debug.Assert(Files.Length = 1)

            ' Compare the original filename to the name of the
            ' returned file.
            Return (Info.Name = Files(0).Name)
        End Function
    End Module
End Namespace
