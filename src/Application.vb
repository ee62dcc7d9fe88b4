''' <summary>
''' Exposes the running assembly's metadata, such as title and version, building a new AssemblyInfo
''' on every read.
''' </summary>
Public Class Application
    Inherits System.Windows.Application

    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class
