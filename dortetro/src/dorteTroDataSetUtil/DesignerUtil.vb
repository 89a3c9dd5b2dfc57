' Tells two hosting runtimes apart by checking which fixed suffix ends the uppercased full name of
' the assembly that defines Integer.
Namespace dorteTroDataSetUtil
Public Class DesignerUtil
    Public Shared Function IsDesignTime() As Boolean
        Dim asm As System.Reflection.Assembly = GetType(Integer).Assembly
        If (Not (asm) Is Nothing) Then
            If (asm.FullName.ToUpper.EndsWith("B77A5C561934E089")) Then
                Return true
            End If
        End If
        Return false
    End Function
    
    ''' <summary>
    ''' Each check is independent, so both this and IsDesignTime can return False.
    ''' </summary>
    Public Shared Function IsRunTime() As Boolean
        Dim asm As System.Reflection.Assembly = GetType(Integer).Assembly
        If (Not (asm) Is Nothing) Then
            If (asm.FullName.ToUpper.EndsWith("969DB8053D3322AC")) Then
                Return true
            End If
        End If
        Return false
    End Function
End Class
End Namespace
