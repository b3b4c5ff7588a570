Imports System.IO

Partial Public Class IOUtils
    ''' <summary>
    ''' PHYSICAL_SLASH separates file-system paths and VIRTUAL_SLASH URL-style paths;
    ''' GetLastFolder splits on whichever it finds first.
    ''' </summary>
    Public Const PHYSICAL_SLASH As String = "\"
    Public Const VIRTUAL_SLASH As String = "/"


    ''' <summary>
    ''' Detecta si una ruta pertenece a una unidad de red (contenida en el
    ''' explorador).
    ''' </summary>
    ''' <returns>True si detecta que la ruta dada pertenece a una red</returns>
    Public Shared Function bDetectIfPathBelongsToNetWorkDrive(ByVal sPath As String) As Boolean
        Dim oNetwork As Object
        Dim oDrivesCollection As Object
        Dim bMatched As Boolean
        Dim i As Integer

        ' Create the WScript.Network object
        oNetwork = CreateObject("WScript.Network")

        ' create Drives collection 
        oDrivesCollection = oNetwork.EnumNetworkDrives

        Try
            bMatched = False

            ' EnumNetworkDrives lists drive letters and remote names alternately, so both are
            ' tested.
            For i = 0 To oDrivesCollection.Count - 1
                If sPath.IndexOf(oDrivesCollection.Item(i).ToString) >= 0 Then
                    bMatched = True
                End If
            Next
            Return bMatched
        Catch ex As Exception
            Throw ex
        Finally
            If Not oNetwork Is Nothing Then
                oNetwork = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Detecta si una ruta pertenece a una unidad logica (contenida en el
    ''' explorador).
    ''' </summary>
    ''' <returns>True si detecta que la ruta dada pertenece a una unidad logica</returns>
    Public Shared Function bDetectIfPathBelongsToLogicalDrive(ByVal sPath As String) As Boolean
        Try
            Dim bMatched As Boolean = False
            Dim oUnidadesLog As String()

            ' GetLogicalDrives returns roots such as "C:\". After ToUpper, "c:\temp" matches,
            ' while "c:/temp" and relative paths like "data\x" do not.
            oUnidadesLog = System.IO.Directory.GetLogicalDrives()

            For Each Unidad As String In oUnidadesLog
                ' A match anywhere in the path counts, not only at its start.
                If sPath.ToUpper.IndexOf(Unidad) >= 0 Then
                    bMatched = True
                End If
            Next

            Return bMatched
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Permite recursivamente copiar archivos de un directorio especificado
    ''' a otro directorio de destino
    ''' </summary>
    ''' <param name="sSourceDir">Directorio origen</param>
    ''' <param name="sDestDir">Directorio destino</param>
    ''' <param name="bRecursive">Bandera que indica si la 
    ''' operación es recursiva</param>
    Public Shared Sub RecursiveCopyFiles(ByVal sSourceDir As String, ByVal sDestDir As String, ByVal bRecursive As Boolean)
        Try
            Dim arrayDir() As String
            Dim arrayFile() As String
            Dim iDirectoryPosition As Integer
            Dim i As Integer
            Dim sDirToCopy As String
            Dim sFileToCopy As String

            'Prepara los directorios agregando el separador al final si es que no lo tienen
            If Not sSourceDir.EndsWith(Path.DirectorySeparatorChar.ToString) Then
                sSourceDir = sSourceDir & Path.DirectorySeparatorChar
            End If
            If Not sDestDir.EndsWith(Path.DirectorySeparatorChar.ToString) Then
                sDestDir = sDestDir & Path.DirectorySeparatorChar
            End If

            If bRecursive Then
                arrayDir = Directory.GetDirectories(sSourceDir)
                For i = 0 To arrayDir.GetUpperBound(0)
                    ' The text after the last separator is the entry name; "C:\src\sub" yields
                    ' "sub".
                    iDirectoryPosition = arrayDir(i).LastIndexOf(Path.DirectorySeparatorChar)
                    'Crea el directorio
                    sDirToCopy = arrayDir(i).Substring(iDirectoryPosition + 1, arrayDir(i).Length - (iDirectoryPosition + 1))
                    ' CreateDirectory does nothing if the folder already exists. Subfolders
                    ' are created even when they hold no files.
                    Directory.CreateDirectory(sDestDir & sDirToCopy)
                    ' Subfolders are copied before the files of this level.
                    RecursiveCopyFiles(arrayDir(i), sDestDir & sDirToCopy, bRecursive)
                Next
            End If

            arrayFile = Directory.GetFiles(sSourceDir)
            For i = 0 To arrayFile.GetUpperBound(0)
                iDirectoryPosition = arrayFile(i).LastIndexOf(Path.DirectorySeparatorChar)
                'Copia el archivo
                sFileToCopy = arrayFile(i).Substring(iDirectoryPosition + 1, arrayFile(i).Length - (iDirectoryPosition + 1))
                ' Existing destination files are overwritten. The destination root is not
                ' created here, so it must exist whenever the source folder holds files.
                File.Copy(arrayFile(i), sDestDir & sFileToCopy, True)
            Next

        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Obtiene un path absoluto de una ruta relativa llave en el web/App.Config.
    ''' </summary>
    ''' <param name="sConfigKeyWithPath">Ruta relativa que se coloco en la llave
    ''' del web/App.Config.</param>
    ''' <returns>Dirección absoluta creada a partir del "CallingAssembly"</returns>
    Public Shared Function GetAbsoluteDirectoryFromRelativePathInConfig(ByVal sConfigKeyWithPath As String) As String
        Dim sPath As String
        Dim oCallingAssembly As CallingAssembly
        Dim sResult As String

        Try
            ' A missing key gives Nothing, and the drive check then throws on it.
            sPath = System.Configuration.ConfigurationSettings.AppSettings.Get(sConfigKeyWithPath)

            ' A path with no drive root is treated as relative and placed under the
            ' CallingAssembly directory, with a backslash between them.
            If Not IOUtils.bDetectIfPathBelongsToLogicalDrive(sPath) Then
                oCallingAssembly = New CallingAssembly
                sResult = oCallingAssembly.Directory & "\" & sPath
                oCallingAssembly = Nothing
            Else
                sResult = sPath
            End If

        Catch ex As Exception
            Throw ex
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Recupera el último nombre de carpeta de una ruta dada
    ''' </summary>
    Public Shared Function GetLastFolder(ByVal sPath As String) As String
        Dim bPathIsPhysical As Boolean
        Dim bPathIsVirtual As Boolean
        Dim sArrayPath() As String

        ' Backslash is tested first, so a path holding both separators is split on backslash
        ' only.
        If sPath.IndexOf(PHYSICAL_SLASH) > -1 Then
            sArrayPath = sPath.Split(CChar(PHYSICAL_SLASH))
            bPathIsPhysical = True
            bPathIsVirtual = False
        ElseIf sPath.IndexOf(VIRTUAL_SLASH) > -1 Then
            sArrayPath = sPath.Split(CChar(VIRTUAL_SLASH))
            ' bPathIsPhysical is True whenever a split happened; bPathIsVirtual only chooses
            ' which separator the trailing check uses.
            bPathIsPhysical = True
            bPathIsVirtual = True
        Else
            bPathIsPhysical = False
            bPathIsVirtual = False
        End If

        If bPathIsPhysical Then
            If bPathIsVirtual Then
                ' A trailing separator leaves an empty last element, so the one before it is
                ' returned. "a/b/c/" gives "c" and "C:\x\y" gives "y".
                If sPath.EndsWith(VIRTUAL_SLASH) Then
                    Return sArrayPath(sArrayPath.Length - 2)
                Else
                    Return sArrayPath(sArrayPath.Length - 1)
                End If
            Else
                If sPath.EndsWith(PHYSICAL_SLASH) Then
                    Return sArrayPath(sArrayPath.Length - 2)
                Else
                    Return sArrayPath(sArrayPath.Length - 1)
                End If
            End If

        End If

        ' With no separator the input comes back unchanged.
        Return sPath
    End Function

    ''' <summary>
    ''' Recupera el último nombre de archivo con extensión de una ruta absoluta
    ''' </summary>
    Public Shared Function GetFileNameFromPath(ByVal sFullPath As String) As String
        Dim iLast As Integer
        Dim sFileNameWithExtension As String
        Dim sArrayPath() As String

        Try
            ' Only backslash separates. "C:\a\b.txt" gives "b.txt", a path ending in a
            ' backslash gives "", and a forward-slash path comes back whole.
            sArrayPath = sFullPath.Split("\"c)
            iLast = sArrayPath.Length - 1
            sFileNameWithExtension = sArrayPath(iLast)
            Return sFileNameWithExtension
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Shared Function GetFileExists(ByVal sFullPath As String) As Boolean
        Try
            Return System.IO.File.Exists(sFullPath)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Abre un archivo ejecutable
    ''' </summary>
    ''' <param name="sFullPath">Ruta</param>
    Public Shared Sub StartFile(ByVal sFullPath As String)
        Try
            ' Process.Start opens the path through the shell, so documents open in their
            ' associated program as well as executables.
            Process.Start(sFullPath)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Indica si el contenido de un archivo contiene la cadena buscada
    ''' </summary>
    Public Shared Function FileContainsString(ByVal sFilePath As String, ByVal sStringToSearch As String) As Boolean
        Dim oReader As System.IO.StreamReader
        Dim sLine As String
        Dim bContained As Boolean
        Try
            bContained = False
            ' The whole file is loaded at once. StreamReader defaults to UTF-8 and switches
            ' encoding on a byte order mark.
            oReader = New System.IO.StreamReader(sFilePath)
            sLine = oReader.ReadToEnd()

            ' The search is case-sensitive, and an empty sStringToSearch is always found.
            If sLine.IndexOf(sStringToSearch) <> -1 Then
                bContained = True
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
                oReader = Nothing
            End If
        End Try
        Return bContained
    End Function

    ''' <summary>
    ''' Recupera la extensión (con el punto) de un nombre de archivo
    ''' </summary>
    Public Shared Function GetFileExtension(ByVal sFile As String) As String
        Dim iLastPointIndex As Integer

        Try
            iLastPointIndex = sFile.LastIndexOf(".")

            ' An index of 0 counts as no extension, so ".config" and "readme" both give "",
            ' while "a.b.txt" gives ".txt".
            If iLastPointIndex <= 0 Then
                Return ""
            Else
                Return sFile.Substring(iLastPointIndex)
            End If

        Catch ex As Log.LogSavedException
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Recupera el nombre de archivo sin extensión
    ''' </summary>
    Public Shared Function GetFileNameWithoutExtension(ByVal sFile As String) As String
        Dim iLastPointIndex As Integer

        Try
            iLastPointIndex = sFile.LastIndexOf(".")

            ' With no dot, or only a leading one, there is no extension and the whole name is returned.
            If iLastPointIndex <= 0 Then
                Return sFile
            Else
                Return sFile.Substring(0, iLastPointIndex)
            End If

        Catch ex As Log.LogSavedException
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Permite cambiar los atributos de un archivo para su modificación
    ''' </summary>
    ''' <param name="sFilePath">Ruta absoluta del archivo</param>
    ''' <param name="oAttribute">Atributo a modificar</param>
    ''' <param name="bAttrValue">Valor que tomará el atributo</param>
    Public Shared Sub ChangeFileAttribute(ByVal sFilePath As String, ByVal oAttribute As FileAttributes, ByVal bAttrValue As Boolean)
        Dim oFileAttributes As FileAttributes

        Try
            ' Only the bits in oAttribute change; the other attributes are written back as
            ' read.
            oFileAttributes = File.GetAttributes(sFilePath)
            If bAttrValue Then
                If (Not (oFileAttributes And oAttribute)) <> 0 Then
                    File.SetAttributes(sFilePath, oFileAttributes Or oAttribute)
                End If
            Else
                ' Clearing is skipped when the attribute is not set.
                If (oFileAttributes And oAttribute) <> 0 Then
                    File.SetAttributes(sFilePath, oFileAttributes And (Not oAttribute))
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Recupera la fecha de última modificación de un archivo
    ''' </summary>
    ''' <param name="sFilePath">Ruta absoluta del archivo</param>
    Public Shared Function GetLastModifyDateTime(ByVal sFilePath As String) As DateTime

        Try
            Return File.GetLastWriteTime(sFilePath)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Obtiene el tamaño en bytes de un archivo
    ''' </summary>
    ''' <param name="sFilePath">Ruta absoluta del archivo</param>
    Public Shared Function GetSize(ByVal sFilePath As String) As Long
        Dim fs As FileStream
        Dim lSize As Long

        Try
            ' Opening the file to read its length makes this throw for a file another process
            ' holds exclusively.
            fs = File.OpenRead(sFilePath)
            lSize = fs.Length
            fs.Close()
            Return lSize

        Catch ex As Exception
            Throw ex
        Finally
            fs = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la fecha de creación de un archivo
    ''' </summary>
    ''' <param name="sFilePath">Ruta del archivo</param>
    Public Shared Function GetCreationDateTime(ByVal sFilePath As String) As DateTime

        Try
            Return File.GetCreationTime(sFilePath)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Entrega un nombre unico posible de archivo.  Generalmente se utiliza
    ''' cuando hay que formatear nombres de archivo compuestos con fecha,
    ''' nombre de login, etc, y que se necesita que sea un nombre unico para
    ''' la ruta asignada.
    ''' </summary>
    ''' <param name="sFilePath">Ruta donde se va a obtener el archivo de destino
    ''' para el cual se va a formatear su nombre.</param>
    ''' <param name="sFileName">Nombre del archivo unico</param>
    Public Shared Function getUniqueFileName(ByVal sFilePath As String, ByVal sFileName As String) As String
        Dim sResult As String

        Try
            ' Uniqueness rests only on Date.Now.Ticks; nothing on disk is checked.
            ' "report.pdf" in "C:\out" gives "C:\out\report" + ticks + ".pdf", and "readme"
            ' gives "C:\out\readme" + ticks.
            sResult = sFilePath & "\" & IOUtils.GetFileNameWithoutExtension(sFileName) & CStr(Date.Now.Ticks) & IOUtils.GetFileExtension(sFileName)
            Return sResult

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Shared Sub CreateFile(ByVal sContent As String, ByVal sFullFilePath As String)
        Dim oEncoding As System.Text.Encoding

        Try
            ' UTF-16 little-endian with no byte order mark, the encoding
            ' readFileContentAsString expects.
            oEncoding = New System.Text.UnicodeEncoding
            CreateFile(oEncoding.GetBytes(sContent), sFullFilePath)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Shared Sub CreateFile(ByVal oContent As Byte(), ByVal sFullFilePath As String)
        Dim oFile As System.IO.FileStream
        Try
            ' FileMode.Create replaces any existing file. The stream is closed even when the
            ' write fails.
            oFile = New System.IO.FileStream(sFullFilePath, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            oFile.Write(oContent, 0, oContent.Length)
        Catch ex As Exception
            Throw ex
        Finally
            If Not oFile Is Nothing Then
                oFile.Close()
            End If
        End Try
    End Sub

    Public Shared Function readFileContent(ByVal sFullPath As String) As Byte()
        Dim oFileStream As System.IO.FileStream
        Dim oReadContent() As Byte

        Try
            oFileStream = New System.IO.FileStream(sFullPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            ' ReDim takes an upper bound. Files over Integer.MaxValue bytes make CInt throw.
            ReDim oReadContent(CInt(oFileStream.Length) - 1)
            oFileStream.Read(oReadContent, 0, CInt(oFileStream.Length))
        Catch ex As Exception
            Throw ex
        Finally
            If Not oFileStream Is Nothing Then
                oFileStream.Close()
            End If
        End Try

        Return oReadContent
    End Function

    Public Shared Function readFileContentAsString(ByVal sFullPath As String) As String
        Dim oReadContent() As Byte
        Dim oEncoding As System.Text.Encoding

        Try
            oReadContent = readFileContent(sFullPath)
            ' Decodes as UTF-16 to match CreateFile(String); text saved in another encoding
            ' decodes wrongly.
            oEncoding = New System.Text.UnicodeEncoding
            Return oEncoding.GetString(oReadContent)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Nos dice si un archivo existe, ayudándose de otra 
    ''' con los datos a comprobar
    ''' </summary>
    ''' <param name="sPathInicialDir">Ruta del archivo a buscar</param>
    ''' <param name="sFileName">Nombre del archivo a buscar</param>
    ''' <param name="iFileWeight">Tamaño del archivo en bytes</param>
    ''' <param name="DataFileModification">Fecha de modificación del archivo</param>
    ''' <remarks>Ejemplo de uso ~ bFileExistsInDir("c:/temp", "hola.JPG", 333701, "17/09/2008 13:17:56")</remarks>
    Public Shared Function bFileExistsInDir(ByVal sPathInicialDir As String, ByVal sFileName As String, ByVal iFileWeight As Integer, ByVal DataFileModification As DateTime, Optional ByRef arrayfiles As ArrayList = Nothing) As Boolean
        Try
            ' ByRef list: a new one is created when none is passed, and the found FileInfo
            ' objects reach the caller through it.
            If arrayfiles Is Nothing Then
                arrayfiles = New ArrayList
            End If

            Dim dirs As System.IO.DirectoryInfo() 'Array de todos los subdirectorios que contenga la ruta de que es pasada al método
            Dim folders As System.IO.DirectoryInfo
            Dim files As System.IO.FileInfo() ' Array que contendrá todos los posibles archivos que sean encontrados con ese nombre
            Dim ofiles As System.IO.FileInfo

            If System.IO.Directory.Exists(sPathInicialDir) Then
                Dim folder As New System.IO.DirectoryInfo(sPathInicialDir) ' Nuestra carpeta de inicio
                dirs = folder.GetDirectories()
                files = folder.GetFiles(sFileName) ' Busco en la raiz de la carpeta

                For Each ofiles In files ' Recorro todos los posibles archivos
                    ' The name match ignores case, the size may differ by one byte, so 333701
                    ' matches files of 333700 to 333702 bytes, and the date is compared to the second.
                    If ofiles.Name.ToLower = sFileName.ToLower And Math.Abs(ofiles.Length - iFileWeight) <= 1 And Utilities.CompareDatesInSeconds(ofiles.LastWriteTime, DataFileModification) = 0 Then 'Si el Archivo existe, entonces....
                        arrayfiles.Add(ofiles)
                    End If
                Next

                For Each folders In dirs ' Recorro éste array
                    ' The recursive result is ignored. Matches collect in the shared
                    ' arrayfiles list, and the count after the loop decides the answer.
                    bFileExistsInDir(folders.FullName, sFileName, iFileWeight, DataFileModification, arrayfiles) ' Entro de forma Recursiva hasta el último directorio
                Next

                ' A caller-supplied list that already holds items makes this True even with no
                ' new match. A missing folder or no match returns False.
                If arrayfiles.Count > 0 Then ' Demostrando que el archivo de este tamaño existe en la ruta enviada
                    Return True
                End If

            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Nos dice si existe algún archivo en un directorio
    ''' </summary>
    ''' <param name="sPathInicialDir">Ruta del archivo a buscar</param>
    ''' <remarks>Ejemplo de uso ~ bFileExistsInDir("c:/temp")</remarks>
    Public Shared Function bFileExistsInDir(ByVal sPathInicialDir As String, Optional ByRef arrayfiles As ArrayList = Nothing) As Boolean
        Try
            If arrayfiles Is Nothing Then
                arrayfiles = New ArrayList
            End If

            Dim dirs As System.IO.DirectoryInfo() 'Array de todos los subdirectorios que contenga la ruta de que es pasada al método
            Dim folders As System.IO.DirectoryInfo
            Dim files As System.IO.FileInfo() ' Array que contendrá todos los posibles archivos que sean encontrados
            Dim ofiles As System.IO.FileInfo

            If System.IO.Directory.Exists(sPathInicialDir) Then
                Dim folder As New System.IO.DirectoryInfo(sPathInicialDir) ' Nuestra capeta de inicio
                dirs = folder.GetDirectories()
                ' Every file of the start folder and of its subfolders, at any depth, is collected.
                files = folder.GetFiles() ' Busco en la raiz de la carpeta

                For Each ofiles In files ' Recorro todos los posibles archivos
                    arrayfiles.Add(ofiles)
                Next

                For Each folders In dirs ' Recorro éste array
                    bFileExistsInDir(folders.FullName, arrayfiles) ' Entro de forma Recursiva hasta el último directorio
                Next

            End If

            ' Even for a start folder that does not exist, a passed list that already has
            ' items gives True.
            If arrayfiles.Count > 0 Then ' Demostrando que existe algún archivo en la ruta enviada
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Devuelve el numero de archivos que hay en una carpeta y todos los subniveles
    ''' que existen en dicha carpeta
    ''' </summary>
    ''' <param name="sPath">Ruta en la que nos posicionamos</param>
    Public Shared Function DirectoryFilesCount(ByVal sPath As String) As Integer
        Try
            ' "" is passed for both the middle argument and the extension.
            Return DirectoryFilesCount(sPath, "", "")
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Devuelve el número de archivos que hay en una carpeta y todos los subniveles
    ''' que existen en dicha carpeta
    ''' </summary>
    ''' <param name="sPath">Ruta en la que nos posicionamos</param>
    ''' <param name="sExtension">Extensión de los elementos que deseamos contar</param>
    Public Shared Function DirectoryFilesCount(ByVal sPath As String, ByVal sExtension As String) As Integer
        Try
            Return DirectoryFilesCount(sPath, "", sExtension)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Devuelve el número de archivos que hay en una carpeta y todos los subniveles
    ''' que existen en dicha carpeta
    ''' </summary>
    ''' <param name="sPath">Ruta en la que nos posicionamos</param>
    ''' <param name="sFileName">Comienzo del nombre de los elementos que deseamos contar; "" para todos</param>
    ''' <param name="sExtension">Extensión de los elementos que deseamos contar; "" para todas</param>
    Public Shared Function DirectoryFilesCount(ByVal sPath As String, ByVal sFileName As String, ByVal sExtension As String) As Integer
        Try
            Return Directory.GetFiles(sPath, sFileName & "*" & sExtension, SearchOption.AllDirectories).Length
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    Public Shared Function dTableHashesFiles(ByVal arrayfiles As ArrayList) As DataTable
        Dim oDtable As DataTable
        Dim oDfila As DataRow
        Dim ofile As IO.FileInfo
        Dim oHashesEnumerator As IEnumerator

        Try
            ' A Nothing list returns Nothing instead of an empty table.
            If Not arrayfiles Is Nothing Then
                oDtable = New DataTable("Tabla_Rutas_Hashes")

                oDtable.Columns.Add(New DataColumn("PATH"))
                oDtable.Columns.Add(New DataColumn("HASH"))

                oHashesEnumerator = arrayfiles.GetEnumerator()

                While oHashesEnumerator.MoveNext()
                    ' Each item must be a FileInfo; anything else fails the implicit cast.
                    ofile = oHashesEnumerator.Current

                    oDfila = oDtable.NewRow
                    oDfila("PATH") = ofile.FullName
                    ' Uses the prefix-based sHashFromFile, not the full-file
                    ' sSHA1HashFromFile.
                    oDfila("HASH") = sHashFromFile(ofile)

                    oDtable.Rows.Add(oDfila)
                End While

            End If
            Return oDtable
        Catch ex As Exception
            Throw ex
        Finally
            oHashesEnumerator = Nothing
            ofile = Nothing
        End Try
    End Function

    ''' <summary>
    ''' SHA1 Hashing para un archivo especificado por la ruta relativa o absoluta
    ''' </summary>
    ''' <param name="oFile">FileSystemInfo</param>
    ''' <returns>Hash formateado como cadena de los valores decimales de sus bytes</returns>
    Public Shared Function sHashFromFile(ByVal oFile As IO.FileSystemInfo) As String
        Dim oEncoding As System.Text.UnicodeEncoding
        Dim sHash As String
        Dim sStringAHashear As String
        Dim oHashedBytes() As Byte
        Dim oBytesAHashear() As Byte
        Dim oSHA1Engine As System.Security.Cryptography.SHA1Managed
        Dim iIterator As Integer

        Try
            oEncoding = New System.Text.UnicodeEncoding
            oSHA1Engine = New System.Security.Cryptography.SHA1Managed
            ' The file is decoded as UTF-16 text before hashing, so this result never matches
            ' sSHA1HashFromFile, which hashes the raw bytes.
            sStringAHashear = readFileContentAsString(oFile.FullName)

            ' Only a prefix of the decoded text is hashed. Text of 1024 characters or more
            ' keeps the first 1024, 512 to 1023 keeps the first 512, and shorter text is
            ' hashed whole. Two files with the same first 1024 characters therefore get the
            ' same hash.
            If sStringAHashear.Length >= 1024 Then
                sStringAHashear = sStringAHashear.Substring(0, 1024) 'Si el archivo es sumamente grueso entonces solamente utilizará los 1024 primeros caracteres
            ElseIf sStringAHashear.Length >= 512 And sStringAHashear.Length < 1024 Then
                sStringAHashear = sStringAHashear.Substring(0, 512)
            End If

            oBytesAHashear = oEncoding.GetBytes(sStringAHashear)
            oHashedBytes = oSHA1Engine.ComputeHash(oBytesAHashear)

            ' Decimal byte values are joined with no separator, so the result is 20 to 60
            ' characters long; bytes 5 and 200 give "5200".
            For iIterator = 0 To oHashedBytes.Length - 1
                sHash += oHashedBytes(iIterator).ToString
            Next

            Return sHash
        Catch ex As Exception
            Throw ex
        Finally
            oEncoding = Nothing
            oSHA1Engine = Nothing
            sStringAHashear = Nothing
            oFile = Nothing
        End Try
    End Function

    Public Shared Function sHashFromFile(ByVal sFileToHash As String) As String
        Dim oEncoding As System.Text.UnicodeEncoding
        Dim sHash As String
        Dim sStringAHashear As String
        Dim oHashedBytes() As Byte
        Dim oBytesAHashear() As Byte
        Dim oSHA1Engine As System.Security.Cryptography.SHA1Managed
        Dim iIterator As Integer

        Try
            oEncoding = New System.Text.UnicodeEncoding
            oSHA1Engine = New System.Security.Cryptography.SHA1Managed
            sStringAHashear = readFileContentAsString(sFileToHash)

            If sStringAHashear.Length >= 1024 Then
                ' Same prefix rule as the FileSystemInfo overload: at most the first 1024
                ' decoded characters are hashed.
                sStringAHashear = sStringAHashear.Substring(0, 1024) 'Si el archivo es sumamente grueso entonces solamente utilizará los 1024 primeros caracteres
            ElseIf sStringAHashear.Length >= 512 And sStringAHashear.Length < 1024 Then
                sStringAHashear = sStringAHashear.Substring(0, 512)
            End If

            oBytesAHashear = oEncoding.GetBytes(sStringAHashear)
            oHashedBytes = oSHA1Engine.ComputeHash(oBytesAHashear)

            For iIterator = 0 To oHashedBytes.Length - 1
                sHash += oHashedBytes(iIterator).ToString
            Next

            Return sHash
        Catch ex As Exception
            ' The path is written to the log with the exception before it is rethrown.
            Log.Server.LogServer.SaveErrorInLogFile(ex, sFileToHash)
            Throw ex
        Finally
            oEncoding = Nothing
            oSHA1Engine = Nothing
            sStringAHashear = Nothing
        End Try
    End Function

    Public Shared Function sSHA1HashFromFile(ByVal pathName As String) As String
        Dim stream As System.IO.FileStream = Nothing
        Dim sha1 As System.Security.Cryptography.HashAlgorithm = Nothing
        Dim sha1hash() As Byte = Nothing
        Dim return_hash As String = ""
        Try
            sha1 = New System.Security.Cryptography.SHA1CryptoServiceProvider
            ' The whole raw byte stream is hashed. FileShare.ReadWrite lets the file be opened
            ' while other processes hold it open for writing.
            stream = New System.IO.FileStream(pathName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            sha1hash = sha1.ComputeHash(stream)
            stream.Close()
            return_hash = BitConverter.ToString(sha1hash)
            ' BitConverter gives uppercase pairs joined by dashes; removing the dashes leaves
            ' 40 hex characters, e.g. "0A-1B" becomes "0A1B".
            return_hash = return_hash.Replace("-", "")
        Catch ex As Exception
            Throw ex
        Finally
            sha1 = Nothing
            If Not stream Is Nothing Then
                stream.Close()
            End If
        End Try
        Return return_hash
    End Function

    ''' <summary>
    ''' Obtiene el contenido de un archivo de texto
    ''' </summary>
    ''' <param name="sPathFile">Path del archivo</param>
    Public Shared Function sStringFromFile(ByVal sPathFile As String) As String
        Dim oFile As FileStream
        Dim oReader As StreamReader
        Dim sResult As String
        Try
            oFile = New FileStream(sPathFile, FileMode.Open, FileAccess.Read)
            oReader = New StreamReader(oFile)
            ' Default UTF-8 decoding with byte order mark detection, unlike
            ' readFileContentAsString.
            sResult = oReader.ReadToEnd()
            oReader.Close()
        Catch ex As Exception
            Throw ex
        Finally

        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Borra archivos con una extensión especificada en el parámetro sSearchPattern. Si hay carpetas, borra todos los archivos que contengan la extensión en cuestión.
    ''' </summary>
    ''' <param name="sPath"> la ruta raíz donde se van a borrar recursivamente las carpetas y archivos con la extensión</param>
    ''' <param name="sSearchPattern">la extensión de los archivos que se van a borrar de la ruta raíz</param>
    Public Shared Sub DeleteFilesWithExtensionInDirectories(ByVal sPath As String, ByVal sSearchPattern As String)
        Try
            DeleteFilesWithExtensionInDirectories(sPath, sSearchPattern, True)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Borra los archivos que cumplen el patrón sSearchPattern en la ruta y, si bRecursive es True, en todas sus subcarpetas.
    ''' </summary>
    Public Shared Sub DeleteFilesWithExtensionInDirectories(ByVal sPath As String, ByVal sSearchPattern As String, ByVal bRecursive As Boolean)
        Dim iSearchOption As SearchOption = SearchOption.TopDirectoryOnly

        Try
            If bRecursive Then
                iSearchOption = SearchOption.AllDirectories
            End If
            For Each sFile As String In Directory.GetFiles(sPath, sSearchPattern, iSearchOption)
                File.Delete(sFile)
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
