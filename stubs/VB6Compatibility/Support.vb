' Stand-in for Microsoft.VisualBasic.Compatibility (the VB6 compatibility library, which is not
' to be had on this machine): only the member that PIProviderLowLevel calls, VB6.CopyArray.
Namespace VB6

    <HideModuleName()>
    Public Module Support

        ''' <summary>
        ''' Returns a shallow copy of the array, or Nothing for Nothing.
        ''' </summary>
        Public Function CopyArray(ByVal Source As Array) As Array
            If Source Is Nothing Then Return Nothing
            Return CType(Source.Clone(), Array)
        End Function

    End Module

End Namespace
