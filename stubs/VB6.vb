' Stand-in for Microsoft.VisualBasic.Compatibility (the VB6 compatibility library), which is
' not to be had here: only the two members that GAMSFileReaderNET calls.
Imports System.Runtime.CompilerServices

Namespace Microsoft.VisualBasic.Compatibility
    Public Module VB6
        ''' <summary>The folder of the calling assembly, that is the component's folder.</summary>
        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Function GetPath() As String
            Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetCallingAssembly().Location)
        End Function

        ''' <summary>A copy of the array, or Nothing for Nothing.</summary>
        Public Function CopyArray(ByVal Source As Array) As Array
            If Source Is Nothing Then Return Nothing
            Return CType(Source.Clone(), Array)
        End Function
    End Module
End Namespace
