Imports System.Reflection

<Assembly: AssemblyFileVersion(ralroRex.xVersion.MyAssemblyVersionCore)>
<Assembly: AssemblyInformationalVersion(ralroRex.AssemblyInfo.AssemblyInformationalVersion)>
<Assembly: AssemblyCompany(ralroRex.xVersion.AssemblyCompany)>
<Assembly: AssemblyCopyright(ralroRex.AssemblyInfo.AssemblyCopyright)>
<Assembly: AssemblyVersion(ralroRex.xVersion.MyAssemblyVersionCore)>
Public Module xBuildInfo
    Public Const Build_Git_Ref As String = "rc/2022/06/30-2.40"
    Public Const Build_Git_SHA As String = "60efcf72a95d5ddd37db364a89aa4ba27c81f4df"
    Public Const Build_Date As String = "2022-07-28 14:29:41"
End Module
Public Module xBuildRevision
    Public Const MyAssemblyVersionCore_BuildRevision As String = ".2207.2824"
    Public Const MyAssemblyVersionCore_Patch As Integer = 22072824
End Module

Public Module xVersion
    Public Const AssemblyCopyrightYear As String = "2022"
    Public Const MyAssemblyVersionCore As String = "2.40.2207.2824"
    Public Const ReleaseChannel As String = "stable"
    Public Const IsStableReleaseChannel = True
    Public Const AssemblyCompany As String = "Belvilix Development, Inc."
End Module
    Public Module AssemblyInfo
        Public Const AssemblyCopyright As String = "Copyright © " & AssemblyCopyrightYear & " " & AssemblyCompany
        Public Const AssemblyInformationalVersion As String = "net48" & " " & "- " & Platform & " - " & Build_Git_SHA

        Public Const net40 As String = "net40"
        Public Const Framework As String = "net48"
        Public Const Platform As String = "AnyCPU"
        Public Const Config As String = "Release"
    End Module
