''' <summary>
''' The running program's version, folder and product name, read from the entry assembly (or
''' ralroRex itself when there is none, as under a test runner).
''' </summary>
Public Class ApplicationInfo
    Private ReadOnly MyAssembly As Reflection.Assembly = If(Reflection.Assembly.GetEntryAssembly(), GetType(ApplicationInfo).Assembly)

    Public ReadOnly Property Version As Version
        Get
            Return MyAssembly.GetName().Version
        End Get
    End Property

    Public ReadOnly Property DirectoryPath As String
        Get
            Return AppDomain.CurrentDomain.BaseDirectory
        End Get
    End Property

    Public ReadOnly Property ProductName As String
        Get
            Return MyAssembly.GetName().Name
        End Get
    End Property
End Class
