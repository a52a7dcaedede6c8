' Loads a requested assembly from a DLL resource embedded in the running assembly, when used as an
' AssemblyResolve handler.
Imports System.IO
Imports System.Reflection

Friend Module StartupUtilities
    Friend Function EmbeddedLoad(sender As Object, e As ResolveEventArgs) As Assembly
        ' The prefix is the first resource name up to its first dot, so a request for "Bar,
        ' Version=…" looks up "Prefix.Bar.dll".
        Dim controlAssemblyName As String = Assembly.GetExecutingAssembly().GetManifestResourceNames()(0).Split(New Char() {"."c})(0)
        Dim assemblyName As String = controlAssemblyName + "." + New AssemblyName(e.Name).Name + ".dll"

        Dim manifestStream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(assemblyName)
        ' Nothing tells the runtime the assembly was not found here.
        If manifestStream Is Nothing Then Return Nothing

        Dim data(CInt((manifestStream.Length - 1))) As Byte
        manifestStream.Read(data, 0, data.Length)
        manifestStream.Dispose()
        Return System.Reflection.Assembly.Load(data)
    End Function
End Module
