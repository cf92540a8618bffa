' Stand-in for the framework's shared library (Mellaria.SAF.SAFShared): version facts of the
' assembly that asks for them.
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Mellaria.SAF.SAFShared

    Public NotInheritable Class ApplicationInformation
        ''' <summary>The file version of the calling assembly.</summary>
        Public Shared ReadOnly Property ExecutingAssemblyFileVersion As FileVersionInfo
            <MethodImpl(MethodImplOptions.NoInlining)>
            Get
                Return FileVersionInfo.GetVersionInfo(Assembly.GetCallingAssembly().Location)
            End Get
        End Property

        ''' <summary>When the calling assembly was built: its file's time.</summary>
        Public Shared ReadOnly Property CompileDate As Date
            <MethodImpl(MethodImplOptions.NoInlining)>
            Get
                Return IO.File.GetLastWriteTime(Assembly.GetCallingAssembly().Location)
            End Get
        End Property
    End Class

End Namespace
