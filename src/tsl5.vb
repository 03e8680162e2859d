Imports System.IO
Imports System.Xml.Serialization

Namespace tsl5

    Public Module Extensiones

        ''' <summary>
        ''' One column per public property of T, typed as the property (a nullable one as its
        ''' underlying type), and one row per item, Nothing as DBNull.
        ''' </summary>
        <Runtime.CompilerServices.Extension>
        Public Function CopyToDataTable(Of T)(Datos As IEnumerable(Of T)) As DataTable
            Dim Tabla As New DataTable(GetType(T).Name)
            Dim Propiedades = GetType(T).GetProperties().Where(Function(p) p.GetIndexParameters().Length = 0).ToList()
            For Each Propiedad In Propiedades
                Tabla.Columns.Add(Propiedad.Name, If(Nullable.GetUnderlyingType(Propiedad.PropertyType), Propiedad.PropertyType))
            Next
            For Each Elemento In Datos
                Tabla.Rows.Add(Propiedades.Select(Function(p) If(p.GetValue(Elemento), DBNull.Value)).ToArray())
            Next
            Return Tabla
        End Function

    End Module

    ''' <summary>
    ''' The answer of the application's lock delegate: whether this screen holds the record, and
    ''' otherwise of what kind the other user's lock is and who holds it.
    ''' </summary>
    Public Class tsBloqueo

        Public Enum TipoBloqueoEnum
            Lectura
        End Enum

        Public Property HaBloqueado As Boolean
        Public Property Tipobloqueo As TipoBloqueoEnum
        Public Property Usuario As String

    End Class

    Public Class Utilidades

        Public Shared Function deserializar(xml As String, tipo As Type) As Object
            Using Lector As New StringReader(xml)
                Return New XmlSerializer(tipo).Deserialize(Lector)
            End Using
        End Function

    End Class

End Namespace
