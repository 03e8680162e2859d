' Defines plain settings objects for form fields and grids, a set of permission flags, simple
' template and action records, and a class of application-wide defaults. The two Propiedades
' classes use an expandable type converter, so a property grid shows them as nested objects whose
' members can be edited in place. Configuracion holds only Shared members, so a change made
' anywhere is seen by every reader in the process.
Namespace zendaVex
<System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))>
Public Class PropiedadesTS
    Public Sub New()

    End Sub
    Public Property NombreCampo As String = ""
    Public Property Modificable As TiposModificacion
    Public Property Obligatorio As Boolean
    Public Property UsualCorreccion As Boolean = True
    Public Property Unico As Boolean = False
    Public Property NumeroObjeto As Integer
    Public Property CapturarEnter As Boolean = True
    ''' <summary>
    ''' Defaults to Upper, so typed text is converted to capitals unless a field sets another
    ''' casing.
    ''' </summary>
    Public Property MayusculasMinusculas As System.Windows.Controls.CharacterCasing = System.Windows.Controls.CharacterCasing.Upper
End Class

<System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))>
Public Class PropiedadesTSGC
    Public Sub New()

    End Sub
    Public Property Descripcion As String
    Public Property CamposObligatorios As String
    Public Property CamposUnicos As String
    Public Property PermitirEliminar As Boolean = True
    ''' <summary>
    ''' Nullable Boolean that starts as True but can also hold Nothing as a third state.
    ''' </summary>
    Public Property PermitirExportar As Boolean? = True
    Public Property EnlazarNulosOVacios As Boolean = False
    ''' <summary>
    ''' Has no initializer, so it stays Nothing until assigned.
    ''' </summary>
    Public Property PermisosDefecto As Permisos
    Public Property CabeceraImpresion As String
    Public Property BusquedaAcentosInsensitivo As Boolean = False
End Class

Public Class Permisos
    Public Sub New()
    End Sub
    Public Property Consultar As Boolean
    Public Property Nuevos As Boolean
    Public Property Eliminar As Boolean
    Public Property Modificar As Boolean
    Public Property Impresion As Boolean
    Public Property Otros As Boolean
    Public Property Exportar As Boolean
End Class

Public Class Plantilla

    Public Sub New()

    End Sub

    Public Property idPlantilla As Integer
    Public Property Descripcion As String

End Class

Public Class Accion

    Public Sub New()

    End Sub

    Public Property idAccion As Integer
    Public Property Descripcion As String

End Class

Public Class Configuracion


    Public Shared ModoBusquedaAND As Boolean = False

    ''' <summary>
    ''' Zero selects whichever InvalidValueBehavior member has the underlying value 0.
    ''' </summary>
    Public Shared ComportamientoValidacion As DevExpress.Xpf.Editors.Validation.InvalidValueBehavior = 0

    Public Shared ModoEventosContextoSavingChanges As ModoContextoSavingChangesEnum = ModoContextoSavingChangesEnum.SoloDespuesGuardar

    Public Shared MostrarBotonCerrarEnPestaña As Boolean = True

    Public Shared NuevosRapido As Boolean = True

    ''' <summary>
    ''' Same name and default as the per-grid setting in PropiedadesTSGC; this one is the shared
    ''' value.
    ''' </summary>
    Public Shared BusquedaAcentosInsensitivo As Boolean = False

    Public Delegate Function DelegadoModoSuperUsuario(Aplicacion As tsUserControl) As Boolean

    ''' <summary>
    ''' Stays Nothing until some code assigns a function; when set, it receives a tsUserControl and
    ''' returns a Boolean.
    ''' </summary>
    Public Shared FuncionModoSuperUsuario As DelegadoModoSuperUsuario

    Public Shared Property OcultarBotonEliminarSinPermisos As Boolean = False

    Public Shared ComportamientoGuardar As ComportamientoGuardarEnum = ComportamientoGuardarEnum.GUARDAR_CERRAR_BUSCAR

End Class
End Namespace
