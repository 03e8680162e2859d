Namespace zendaVex

    ''' <summary>When a field or grid may be changed; the zero member leaves it always modifiable.</summary>
    Public Enum TiposModificacion
        Modificable = 0
        NoModificable
        ModificableEnNuevos
        ModificableEnExistentes
    End Enum

    ''' <summary>When a screen hears of its context's saves.</summary>
    Public Enum ModoContextoSavingChangesEnum
        SoloDespuesGuardar
    End Enum

    ''' <summary>What follows a save.</summary>
    Public Enum ComportamientoGuardarEnum
        GUARDAR_CERRAR_BUSCAR
    End Enum

End Namespace
