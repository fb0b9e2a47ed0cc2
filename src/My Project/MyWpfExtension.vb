Namespace My

    ''' <summary>
    ''' For a WPF program the compiler supplies no My.Application: this one is the running
    ''' Application.
    ''' </summary>
    <HideModuleName()>
    Module MyWpfExtension
        Friend ReadOnly Property Application As Global.BravaNix.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.BravaNix.Application)
            End Get
        End Property
    End Module

End Namespace

Partial Class Application

    ''' <summary>
    ''' Title, version and the other attributes of this program's assembly.
    ''' </summary>
    Friend ReadOnly Property Info As ApplicationServices.AssemblyInfo
        Get
            Return New ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
