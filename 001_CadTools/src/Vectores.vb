''' <summary>
''' Arrays are indexed 1 to 3 and must be allocated by the caller; slot 0 is unused.
''' </summary>
Module Vectores
	
	'============================================
	' Este módulo gestiona las direcciones y
	' matrices de rotación, el producto de
	' vectores y matrices, y los cambios de
	' coordenadas de vectores, representándolos
	' tanto en precisión simple como en doble.
	'============================================

    Public Sub transpuesta(ByVal f As Integer, ByVal c As Integer, ByVal mat1(,) As Double, ByRef mat2(,) As Double)
        ' f: filas de mat1...c: columnas de mat1...esto solo vale para matrices
        ' rectangulares y cuadradas...mat2 es lo que obtenemos
        Dim i As Integer
        Dim j As Integer
        ' mat2 is not resized, so it must already hold at least c rows and f columns.
        For i = 1 To c
            For j = 1 To f
                mat2(i, j) = mat1(j, i)
            Next j
        Next i
    End Sub

    'multiplicadores
    Public Sub prod3x1s(ByVal matriz(,) As Single, ByVal vector() As Single, ByRef resultado() As Single)
        resultado(1) = matriz(1, 1) * vector(1) + matriz(1, 2) * vector(2) + matriz(1, 3) * vector(3)
        resultado(2) = matriz(2, 1) * vector(1) + matriz(2, 2) * vector(2) + matriz(2, 3) * vector(3)
        resultado(3) = matriz(3, 1) * vector(1) + matriz(3, 2) * vector(2) + matriz(3, 3) * vector(3)
    End Sub

    Public Sub prod3x1d(ByVal matriz(,) As Double, ByVal vector() As Double, ByRef resultado() As Double)
        resultado(1) = matriz(1, 1) * vector(1) + matriz(1, 2) * vector(2) + matriz(1, 3) * vector(3)
        resultado(2) = matriz(2, 1) * vector(1) + matriz(2, 2) * vector(2) + matriz(2, 3) * vector(3)
        resultado(3) = matriz(3, 1) * vector(1) + matriz(3, 2) * vector(2) + matriz(3, 3) * vector(3)
    End Sub

    Public Sub prod3x1_3F(ByVal matriz(,) As Double, ByVal vector As Vector3D, ByRef resultado As Vector3D)
        resultado.X = matriz(1, 1) * vector.X + matriz(1, 2) * vector.Y + matriz(1, 3) * vector.Z
        resultado.Y = matriz(2, 1) * vector.X + matriz(2, 2) * vector.Y + matriz(2, 3) * vector.Z
        resultado.Z = matriz(3, 1) * vector.X + matriz(3, 2) * vector.Y + matriz(3, 3) * vector.Z
    End Sub
    ' PRODUCTO VECTORIAL
    Public Sub prodvec(ByVal v1() As Double, ByVal v2() As Double, ByRef v() As Double)
        ' v must be a different array from v1 and v2, since v(1) is written before v1(1) and v2(1)
        ' are read again. Example: (1, 0, 0) x (0, 1, 0) = (0, 0, 1).
        v(1) = v1(2) * v2(3) - v1(3) * v2(2)
        v(2) = v1(3) * v2(1) - v1(1) * v2(3)
        v(3) = v1(1) * v2(2) - v1(2) * v2(1)
    End Sub
    Public Function prodvec_s(ByVal v1 As Vector3D, ByVal v2 As Vector3D) As Vector3D
        prodvec_s.X = v1.Y * v2.Z - v1.Z * v2.Y
        prodvec_s.Y = v1.Z * v2.X - v1.X * v2.Z
        prodvec_s.Z = v1.X * v2.Y - v1.Y * v2.X
    End Function
    ' PRODUCTO ESCALAR
    Public Function pr_escalar(ByRef v1() As Double, ByRef v2() As Double) As Double
        pr_escalar = v1(1) * v2(1) + v1(2) * v2(2) + v1(3) * v2(3)
    End Function

    Public Function prodesc_d(ByVal v1 As Vector3D, ByVal v2 As Vector3D) As Double
        prodesc_d = v1.X * v2.X + v1.Y * v2.Y + v1.Z * v2.Z
    End Function
    ' MODULO DEL VECTOR
    Public Function modul(ByRef v() As Double) As Double
        Dim valor As Double
        ' toma el valor del módulo del vector libre v
        valor = v(1) * v(1) + v(2) * v(2) + v(3) * v(3)
        ' Any sum not greater than 0, NaN included, returns 0.
        If valor > 0 Then
            modul = System.Math.Sqrt(valor)
        Else
            modul = 0
        End If
    End Function
    Public Function modul_D(ByVal vector As Vector3D) As Double
        Dim valor As Double

        ' toma el valor del módulo del vector libre v

        valor = vector.X * vector.X + vector.Y * vector.Y + vector.Z * vector.Z
        If valor > 0 Then
            modul_D = System.Math.Sqrt(valor)
        Else
            modul_D = 0
        End If
    End Function
    ' TRANSFORMACION GRADOS A RADIANES
    Public Function grad_rad(ByVal grau As Double) As Double
        ' This factor matches pi/180 to seven significant digits; 90 gives 1.570796000.
        grad_rad = grau * 0.0174532888889
    End Function

    ''' <summary>
    ''' Equal points give modulo 0, and each component becomes 0/0, which is NaN in Double
    ''' arithmetic. Example: (0,0,0) to (3,4,0) gives (0.6, 0.8, 0).
    ''' </summary>
    Public Function eje_dirx(ByVal origen As Vector3D, ByVal final As Vector3D) As Vector3D
        ' TOMA LOS DIRECTORES DE UNA RECTA QUE PASA POR DOS PUNTOS
        ' ORIGEN Y FINAL;
        ' LOS DIRECTORES SE HACEN UNITARIOS

        Dim modulo As Double
        Dim vectaux As Vector3D

        vectaux.X = final.X - origen.X
        vectaux.Y = final.Y - origen.Y
        vectaux.Z = final.Z - origen.Z
        modulo = modul_D(vectaux)
        eje_dirx.X = vectaux.X / modulo
        eje_dirx.Y = vectaux.Y / modulo
        eje_dirx.Z = vectaux.Z / modulo

    End Function

    ''' <summary>
    ''' Builds diry and dirz perpendicular to dirx, turned ang degrees about it, and returns them at
    ''' unit length. Example: dirx = (1,0,0) with ang = 0 gives diry = (0,0,1) and dirz = (0,-1,0).
    ''' </summary>
    Public Sub directores_b(ByVal ang As Double, ByVal dirx As Vector3D, ByRef diry As Vector3D, ByRef dirz As Vector3D)
        Dim rad As Double
        ' This local hides the module function modul inside this method; modul_D is used for
        ' lengths.
        Dim modul As Double
        Dim ejeauxx As Vector3D
        Dim ejeauxy As Vector3D
        Dim ejeauxz As Vector3D

        ' desarrollo de tener en cuenta el ángulo ang(en grados)

        ' parto de un vector auxiliar para obtener el eje Y justo perpendicular
        ' a la dirección principal del tubo. 

        If dirx.Z >= 0.9999999 AndAlso dirx.Z <= 1.000000111 Then
            ' es vertical
            ejeauxx.Y = 1.0
            ejeauxx.X = 0
            ejeauxx.Z = 0
        ElseIf dirx.Z = -1.0 Then
            ejeauxx.Y = -1.0
            ejeauxx.X = 0
            ejeauxx.Z = 0
        Else
            ' no vertical:
            ejeauxx.Z = 1.0
            ejeauxx.Y = 0
            ejeauxx.X = 0
            ' lo usual, el vector paralelo no es vertical, exterior:
        End If
        ' obtengo la perpendicular al dirx que está en el plano XY
        ' si no es una vertical
        ejeauxy = prodvec_s(dirx, ejeauxx)
        ' ejeauxz adquiere la dirección perpendicular a dirx y a ejeauxy
        ejeauxz = prodvec_s(ejeauxy, dirx)

        ' rotamos el vector perpendicular a dirx
        ' para que adquiera la posición diry

        If ang <> 0 Then
            rad = grad_rad(ang)
            ' ejeauxx is no longer needed as the auxiliary axis and now holds (0, cos, sin); the
            ' cross products above must run before this.
            ejeauxx.X = 0
            ejeauxx.Y = Math.Cos(rad)
            ejeauxx.Z = Math.Sin(rad)
            ' diry = cos * ejeauxz + sin * ejeauxy, a turn of ang within the plane normal to dirx.
            diry.X = ejeauxz.X * ejeauxx.Y + ejeauxy.X * ejeauxx.Z
            diry.Y = ejeauxz.Y * ejeauxx.Y + ejeauxy.Y * ejeauxx.Z
            diry.Z = ejeauxz.Z * ejeauxx.Y + ejeauxy.Z * ejeauxx.Z
        Else
            diry = ejeauxz
        End If
        ' obtenemos la perpendicular a dirx y a diry
        dirz = prodvec_s(dirx, diry)
        ' hacemos unitarios a Y y a Z
        modul = modul_D(diry)
        diry.X = diry.X / modul
        diry.Y = diry.Y / modul
        diry.Z = diry.Z / modul
        modul = modul_D(dirz)
        dirz.X = dirz.X / modul
        dirz.Y = dirz.Y / modul
        dirz.Z = dirz.Z / modul

    End Sub


    ''' <summary>
    ''' Each row holds one local axis, so prod3x1d(rot, v) gives the components of a global vector v
    ''' in the local system. For orthonormal axes, the transpose undoes it. rot must already be at
    ''' least 3 by 3.
    ''' </summary>
    Public Sub rotacion_g_l_D(ByVal dirx As Vector3D, ByVal diry As Vector3D, ByVal dirz As Vector3D, ByRef rot(,) As Double)
        ' ESTABLECE UNA MATRIZ DE ROTACION DE 3X3
        ' ENTRE UN SISTEMA GLOBAL X;Y;Z A UNO LOCAL
        ' DEFINIDO POR dirx,dirz,diry
        ' El sistema global debe estar a derechas
        ' y el local viene dado por tres direcciones ya
        ' unitarias y perpendiculares entre si.


        rot(1, 1) = dirx.X
        rot(1, 2) = dirx.Y
        rot(1, 3) = dirx.Z
        rot(2, 1) = diry.X
        rot(2, 2) = diry.Y
        rot(2, 3) = diry.Z
        rot(3, 1) = dirz.X
        rot(3, 2) = dirz.Y
        rot(3, 3) = dirz.Z

        ' FIJARSE QUE RESULTA UNA MATRIZ DE ROTACION CUADRADA 3x3
        ' EQUIVALENTE AL CONJUNTO DE TODOS LOS DIRECTORES DEL SISTEMA LOCAL
    End Sub

End Module
