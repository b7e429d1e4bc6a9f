''' <summary>Faculty keys and the tables the capture programs pass in.</summary>
Public Module Datos
    ''' <summary>
    ''' Short constant aliases for the faculty keys, so InlineData attributes, which need constants,
    ''' can name them.
    ''' </summary>
    Public Const DER = Comunes.DERECHO, ECO = Comunes.ECONOMIA, MED = Comunes.MEDICINA, HAB = Comunes.HABITAT
    Public Const EST = Comunes.ESTOMA, HUA = Comunes.HUASTECA, CAR = Comunes.CARHS, ENF = Comunes.ENFERMERIA

    ''' <summary>
    ''' Each column takes the type of the first value in that position that is neither Nothing nor
    ''' DBNull, and is String otherwise. For example, a Date in fin_semestre gives a Date column.
    ''' </summary>
    Public Function Tabla(columnas As String, ParamArray filas() As IList) As DataTable
        Dim dt As New DataTable
        Dim nombres = columnas.Split(","c)
        For c = 0 To nombres.Length - 1
            Dim tipo As Type = GetType(String)
            For Each f In filas
                If f(c) IsNot Nothing AndAlso f(c) IsNot DBNull.Value Then tipo = f(c).GetType : Exit For
            Next
            dt.Columns.Add(nombres(c), tipo)
        Next
        For Each f In filas
            ' Rows.Add takes an object array, so each IList row is copied into one first.
            Dim valores(f.Count - 1) As Object
            f.CopyTo(valores, 0)
            dt.Rows.Add(valores)
        Next
        Return dt
    End Function

    Public Function Columna(nombre As String, ParamArray valores() As Object) As DataTable
        ' Wraps each value as a one-element row, giving a single-column table.
        Return Tabla(nombre, valores.Select(Function(v) CType({v}, IList)).ToArray())
    End Function

    Public Function Conjunto(ParamArray tablas() As DataTable) As DataSet
        Dim ds As New DataSet
        ' A table that already belongs to a DataSet cannot be added to another, so a copy is added
        ' instead.
        For Each t In tablas : ds.Tables.Add(If(t.DataSet Is Nothing, t, t.Copy())) : Next
        Return ds
    End Function
End Module
