Option Strict On
Option Explicit On



Partial Class Application
    Inherits System.Windows.Application
    
    <Global.System.Diagnostics.DebuggerHiddenAttribute()>  _
    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Dim mp As New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly)
            Return mp
        End Get
    End Property
End Class
