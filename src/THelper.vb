Public Class THelper
    ''' <summary>This script's name, its assembly's: the value a menu request carries.</summary>
    Public Shared Function getScriptname() As String
        Return Reflection.Assembly.GetExecutingAssembly().GetName().Name
    End Function
End Class
