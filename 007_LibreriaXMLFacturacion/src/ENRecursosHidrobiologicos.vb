''' <summary>
''' Groups four lists of name, description, unloading place and unloading date entries. Unlike
''' ENDetraccion, these lists are not created here, so each one stays Nothing until a caller assigns
''' it.
''' </summary>
Public Class ENRecursosHidrobiologicos

    Public Property RecursosHidrobiologicos_Nombre() As List(Of ENRecursosHidrobiologicos_Nombre)
    Public Property RecursosHidrobiologicos_Descripcion() As List(Of ENRecursosHidrobiologicos_Descripcion)
    Public Property RecursosHidrobiologicos_LugarDescarga() As List(Of ENRecursosHidrobiologicos_LugarDescarga)
    Public Property RecursosHidrobiologicos_FechaDescarga() As List(Of ENRecursosHidrobiologicos_FechaDescarga)

End Class
