' Stand-in for Windows.Storage: the app's local folder is a real folder under the user's local
' application data, one per program, and its files are read and written for real.
Namespace Windows.Storage

    Public Enum CreationCollisionOption
        FailIfExists
        ReplaceExisting
        OpenIfExists
    End Enum

    Public Class ApplicationData
        Public Shared ReadOnly Property Current As New ApplicationData

        Public ReadOnly Property LocalFolder As StorageFolder
            Get
                Dim folder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), Reflection.Assembly.GetEntryAssembly().GetName().Name)
                Return New StorageFolder(IO.Directory.CreateDirectory(folder).FullName)
            End Get
        End Property
    End Class

    Public Class StorageFile
        Public ReadOnly Property Path As String

        Public Sub New(path As String)
            Me.Path = path
        End Sub
    End Class

    Public Class StorageFolder
        Public ReadOnly Property Path As String

        Public Sub New(path As String)
            Me.Path = path
        End Sub

        Public Function CreateFolderAsync(desiredName As String, options As CreationCollisionOption) As Task(Of StorageFolder)
            ' The options are ignored, so an existing folder is returned even with FailIfExists,
            ' unlike Windows.Storage, which fails in that case.
            Return Task.FromResult(New StorageFolder(IO.Directory.CreateDirectory(IO.Path.Combine(Path, desiredName)).FullName))
        End Function

        ' Fails when the file exists, unless the option replaces it.
        Public Function CreateFileAsync(desiredName As String, Optional options As CreationCollisionOption = CreationCollisionOption.FailIfExists) As Task(Of StorageFile)
            Dim file = IO.Path.Combine(Path, desiredName)
            ' OpenIfExists fails on an existing file here, as FailIfExists does, unlike
            ' Windows.Storage, which opens the file.
            IO.File.Open(file, If(options = CreationCollisionOption.ReplaceExisting, IO.FileMode.Create, IO.FileMode.CreateNew)).Close()
            Return Task.FromResult(New StorageFile(file))
        End Function

        Public Function GetFilesAsync() As Task(Of IReadOnlyList(Of StorageFile))
            Return Task.FromResult(Of IReadOnlyList(Of StorageFile))(IO.Directory.GetFiles(Path).Order().Select(Function(file) New StorageFile(file)).ToList())
        End Function
    End Class

    Public Class FileIO
        Public Shared Function WriteTextAsync(file As StorageFile, contents As String) As Task
            IO.File.WriteAllText(file.Path, contents)
            Return Task.CompletedTask
        End Function

        Public Shared Function ReadTextAsync(file As StorageFile) As Task(Of String)
            Return Task.FromResult(IO.File.ReadAllText(file.Path))
        End Function
    End Class

End Namespace
