Imports System

Partial Class WpfApp
    Inherits System.Windows.Application
    
    <System.Diagnostics.DebuggerHiddenAttribute()>  _
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property
End Class
