Namespace Global.CylaTia
    Friend Module Administration
        ''' <summary>
        ''' Returns the text before the first Chr(0) of a buffer that a native call wrote into, or
        ''' the whole string when it holds none.
        ''' </summary>
        Public Function NonCString(ByVal Value As String) As String
            Dim NullIndex As Integer = Value.IndexOf(Chr(0))
            If NullIndex < 0 Then Return Value
            Return Value.Substring(0, NullIndex)
        End Function
    End Module
End Namespace
