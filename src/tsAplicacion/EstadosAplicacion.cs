/*
 * Defines the application's states as integer enum values.
 */
namespace zendaVex
{
    public enum EstadosAplicacion
    {
        SinDatos = 0,
        Nuevo = 1, 
        ModificandoRegistro = 2, 
        AplicacionSinIndice = 3,
        /// <summary>
        /// Cancelado sits at 100, apart from the consecutive 0–3 states.
        /// </summary>
        Cancelado = 100
    }
  
}
