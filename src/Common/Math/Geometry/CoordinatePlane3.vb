' Models a plane in 3D space that carries its own 2D frame: an origin plus two in-plane axes, u
' and v, from which the base plane's unit normal and offset are derived. Every constructor ends in
' the one taking origin, u and v, so the normal is always the normalized u × v and the offset
' always comes from the origin. The other constructors only choose the axes, by default a
' horizontal u and a v leaning upward. getPointAt and the 4×4 arrays map between plane coordinates
' and world space, and that frame drives the horizontal distance, azimuth and in-plane angle
' calculations. The nested save class keeps origin, u and v, and loading rebuilds the plane
' through the same constructor.
Imports ZaltaLor.Extensions

Namespace Common.Math.Geometry
    Partial Public Class CoordinatePlane3
        Inherits Plane3

        ''' <summary>
        ''' Stored exactly as given, so u and v need not be unit length or perpendicular when built
        ''' through the three-argument constructor.
        ''' </summary>
        Private uVector_ As Vector3
        Private vVector_ As Vector3

        Private origin_ As Point3

        ''' <summary>
        ''' The plane through origin spanned by uVector and vVector; the normal is u x v, normalized.
        ''' </summary>
        Public Sub New(origin As Point3, uVector As Vector3, vVector As Vector3)
            ' The offset is minus the origin's projection on the unit normal, so n·origin plus the
            ' offset is zero. u × v is computed twice here because MyBase.New must come first.
            MyBase.New(uVector.crossProduct(vVector).norm(), -origin.dotProduct(uVector.crossProduct(vVector).norm()))
            origin_ = origin
            uVector_ = uVector
            vVector_ = vVector
        End Sub

        ''' <summary>
        ''' The plane through origin with the given normal. uVector is horizontal (Up x normal) and
        ''' vVector = normal x uVector leans upwards; a vertical normal takes East as uVector.
        ''' </summary>
        Public Sub New(origin As Point3, normal As Vector3)
            ' With unit normal n and horizontal u, v = n × u is the part of Up perpendicular to n,
            ' rescaled to unit length. For example, a normal pointing East gives u = Up × East and
            ' v = Up.
            Me.New(origin, horizontalAxis(normal.norm()), normal.norm().crossProduct(horizontalAxis(normal.norm())))
        End Sub

        ''' <summary>
        ''' The plane with the given normal azimuth and dip (radians, as Vector3.CreateNormalVector
        ''' takes them), its axes turned by rotation about the normal.
        ''' </summary>
        Public Sub New(origin As Point3, azimuth As Double, dip As Double, rotation As Double)
            ' rotatedAxes runs twice with the same arguments; index 0 supplies u and index 1
            ' supplies v = normal × u.
            Me.New(origin, rotatedAxes(Vector3.CreateNormalVector(azimuth, dip), rotation)(0), rotatedAxes(Vector3.CreateNormalVector(azimuth, dip), rotation)(1))
        End Sub

        ''' <summary>
        ''' The plane itself, with its point nearest the world origin as origin.
        ''' </summary>
        Public Sub New(plane As Plane3)
            Me.New(plane.arbitraryPoint(), plane.normal)
        End Sub

        Public Sub New(plane As Plane3, origin As Point3)
            ' The origin is not checked against the plane. Only the plane's normal is kept, so an
            ' origin off the plane gives a parallel plane through that origin.
            Me.New(origin, plane.normal)
        End Sub

        ''' <summary>
        ''' Up × normal is perpendicular to both, so it is horizontal and lies in the plane. When
        ''' the normal is (nearly) vertical this product vanishes below Epsilon, and East is used
        ''' instead.
        ''' </summary>
        Private Shared Function horizontalAxis(normal As Vector3) As Vector3
            Dim u As Vector3 = Vector3.Up.crossProduct(normal)
            Return If(u.magnitude() < Vector3.Epsilon, Vector3.East, u.norm())
        End Function

        Private Shared Function rotatedAxes(normal As Vector3, rotation As Double) As Vector3()
            ' u comes from Vector3.Rotate, called on the normal with the angle and the default
            ' horizontal axis. v completes the frame as normal × u.
            Dim u As Vector3 = normal.Rotate(rotation, horizontalAxis(normal))
            Return {u, normal.crossProduct(u)}
        End Function

        Public ReadOnly Property uVector() As Vector3
            Get
                Return uVector_
            End Get
        End Property

        Public ReadOnly Property vVector() As Vector3
            Get
                Return vVector_
            End Get
        End Property

        Public ReadOnly Property origin() As Point3
            Get
                Return origin_
            End Get
        End Property

        ''' <summary>
        ''' The coordinates scale the stored axes, so they are lengths only when u and v are unit
        ''' vectors; for example, (2, 3) gives origin + 2u + 3v.
        ''' </summary>
        Public Function getPointAt(u As Double, v As Double) As Point3
            Return origin_ + u * uVector_ + v * vVector_
        End Function

        Public Function getPointAt(u As Double, v As Double, w As Double) As Point3
            ' w moves off the plane along the base normal, which the constructor normalized, so w
            ' is a signed distance from the plane.
            Return origin_ + u * uVector_ + v * vVector_ + w * _normal
        End Function

        ''' <summary>
        ''' A missing 2D point gives Nothing instead of an exception.
        ''' </summary>
        Public Function getPointAt(p As Point2) As Point3
            If p Is Nothing Then
                Return Nothing
            Else
                Return origin_ + p.x * uVector_ + p.y * vVector_
            End If
        End Function

        ''' <summary>
        ''' Each row dots (p − origin) with one axis, so world p maps to (along u, height above the
        ''' plane, along v). Points on the plane therefore land on local y = 0, the XZ plane.
        ''' </summary>
        Public Overrides Function getXZTransform() As Double(,)
            Return New Double(3, 3) {
                {uVector_.x, uVector_.y, uVector_.z, -origin_.dotProduct(uVector_)},
                {normal.x, normal.y, normal.z, -origin_.dotProduct(normal)},
                {vVector_.x, vVector_.y, vVector_.z, -origin_.dotProduct(vVector_)},
                {0.0, 0.0, 0.0, 1.0}
            }
        End Function

        ''' <summary>
        ''' Its columns are u, normal and v, plus the origin as translation. This undoes
        ''' getXZTransform only when the three axes are mutually perpendicular unit vectors, because
        ''' the transpose is then the rotation's inverse.
        ''' </summary>
        Public Function getInverseXZTransform() As Double(,)
            Return New Double(3, 3) {
                {uVector_.x, normal.x, vVector_.x, origin_.x},
                {uVector_.y, normal.y, vVector_.y, origin_.y},
                {uVector_.z, normal.z, vVector_.z, origin_.z},
                {0.0, 0.0, 0.0, 1.0}
            }
        End Function

        ''' <summary>
        ''' Same rows as getXZTransform but in the order u, v, normal, so the plane lands on local z
        ''' = 0 and z becomes the signed distance from the plane.
        ''' </summary>
        Public Function getXYTransform() As Double(,)
            Return New Double(3, 3) {
                {uVector_.x, uVector_.y, uVector_.z, -origin_.dotProduct(uVector_)},
                {vVector_.x, vVector_.y, vVector_.z, -origin_.dotProduct(vVector_)},
                {normal.x, normal.y, normal.z, -origin_.dotProduct(normal)},
                {0.0, 0.0, 0.0, 1.0}
            }
        End Function

        Public Function World3d_To_Local2d(point As Point3) As System.Drawing.PointF
            Dim transMatrix = getXYTransform()
            ' The local z (distance off the plane) is dropped below. x and y are narrowed to
            ' Single.
            Dim transedPoint3 = point.transform(transMatrix)
            Dim result = New System.Drawing.PointF(CSng(transedPoint3.x), CSng(transedPoint3.y))
            Return result
        End Function

        ''' <summary>
        ''' 取得方位角，Y為正北，X為正東，順時針轉的角度
        ''' </summary>
        ''' <returns></returns>
        Public Function GetAzimuth() As Double
            ' ATan2 outputs angle range from -180度 ~ 180度.
            Dim radian = System.Math.Atan2(-vVector.x, -vVector.y)
            ' Atan2 of the negated components puts −v's bearing in −180..180; adding 180 turns it
            ' into v's bearing, clockwise from north. For example, v = (1, 0, 0) gives Atan2(−1,
            ' −0) = −90° and a result of 90, and v = (−1, 0, 0) gives 270.
            Dim angle = radian / System.Math.PI * 180 + 180

            Return angle
        End Function

        ''' <summary>
        ''' 透過座標轉換矩形，得到座標轉換後的平面座標系統。
        ''' </summary>
        ''' <param name="transformation"></param>
        ''' <returns></returns>
        Public Function Transform(transformation As Matrix4) As CoordinatePlane3
            ' Origin and both axes go through the same matrix rows. The result is built by the
            ' three-argument constructor, so its normal is recomputed from the transformed u × v.
            Return New CoordinatePlane3(origin.transform(transformation.Rows), uVector.transform(transformation.Rows), vVector.transform(transformation.Rows))
        End Function

        ''' <summary>
        ''' 計算a點與b點在此平面的水平面上兩點間的距離
        ''' </summary>
        ''' <param name="a"></param>
        ''' <param name="b"></param>
        ''' <returns></returns>
        Public Function CalculateHorizontalDistance(a As Point3, b As Point3) As Double
            ' Returns NaN for null or non-finite input instead of throwing.
            Dim distance As Double
            If a Is Nothing OrElse b Is Nothing OrElse a.x.IsNanOrInfinity OrElse a.y.IsNanOrInfinity OrElse a.z.IsNanOrInfinity OrElse b.x.IsNanOrInfinity OrElse b.y.IsNanOrInfinity OrElse b.z.IsNanOrInfinity Then
                distance = Double.NaN
            Else
                ' 投影到this.normal，座標系統以this.uv為主。
                Dim a_2D = Me.project(a)
                Dim b_2D = Me.project(b)

                ' The projections are checked again, so a failed projection also yields NaN.
                If a_2D Is Nothing OrElse b_2D Is Nothing OrElse a_2D.x.IsNanOrInfinity OrElse a_2D.y.IsNanOrInfinity OrElse a_2D.z.IsNanOrInfinity OrElse b_2D.x.IsNanOrInfinity OrElse b_2D.y.IsNanOrInfinity OrElse b_2D.z.IsNanOrInfinity Then
                    distance = Double.NaN
                Else
                    ' 投影在平面的點，將座標系統換成以水平面的水平座標為主，因此水平線為x軸。
                    Dim hcp = New CoordinatePlane3(a_2D, _normal)
                    ' 回傳x數值，也就是水平面兩點之間的距離。
                    Dim bb = hcp.World3d_To_Local2d(b_2D)
                    ' Signed, and limited to Single precision by World3d_To_Local2d.
                    distance = bb.X
                End If
            End If
            Return distance
        End Function

        ''' <summary>
        ''' 某個方向，在此平面上會覆蓋的角度。
        ''' </summary>
        ''' <param name="direction"></param>
        ''' <returns></returns>
        Public Function ApparentRotation(direction As Vector3) As Double
            If direction Is Nothing Then
                Return Double.NaN
            Else
                ' 投影至此平面上的方向向量
                Dim dir_proj = Me.project(direction).norm
                ' The angle runs from v toward −u. For unit orthogonal axes, d = −v gives Atan2(0,
                ' 1) + π = π, d = −u gives π/2, and d = u gives 3π/2; the range is 0 to 2π.
                Dim rotation = System.Math.Atan2(dir_proj.dotProduct(uVector_), -dir_proj.dotProduct(vVector_)) + System.Math.PI
                ' Within 0.001 rad, results near 0 or 2π collapse to 0, so a direction along v has
                ' one value whatever the sign of Atan2's zero. The following checks snap
                ' near-quarter turns to exact multiples of π/2.
                If System.Math.Abs(rotation) <= 0.001 OrElse System.Math.Abs(rotation - System.Math.PI * 2) <= 0.001 Then
                    rotation = 0
                End If
                If System.Math.Abs(rotation - System.Math.PI / 2) <= 0.001 Then
                    rotation = System.Math.PI / 2
                End If
                If System.Math.Abs(rotation - System.Math.PI) <= 0.001 Then
                    rotation = System.Math.PI
                End If
                If System.Math.Abs(rotation - System.Math.PI * 3 / 2) <= 0.001 Then
                    rotation = System.Math.PI * 3 / 2
                End If
                Return rotation
            End If
        End Function

        ''' <summary>
        ''' The normal is not compared on its own because every instance derives it from u × v. Each
        ''' component is compared within precision through EffectivelyEqualValue.
        ''' </summary>
        Public Shared Function EffectivelyEquals(plane1 As CoordinatePlane3, plane2 As CoordinatePlane3, Optional precision As Double = 0.00001) As Boolean
            If plane1 Is Nothing AndAlso plane2 Is Nothing Then
                Return True
            Else
                If plane1 Is Nothing OrElse plane2 Is Nothing Then
                    Return False
                Else
                    If plane1.origin_.EffectivelyEqualValue(plane2.origin_, precision) = False Then
                        Return False
                    Else
                        If plane1.uVector_.EffectivelyEqualValue(plane2.uVector_, precision) = False Then
                            Return False
                        Else
                            If plane1.vVector_.EffectivelyEqualValue(plane2.vVector_, precision) = False Then
                                Return False
                            Else
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Exact comparison of origin, u and v, with no tolerance. Use EffectivelyEquals for values
        ''' that passed through arithmetic.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim pl = TryCast(obj, CoordinatePlane3)
            If pl Is Nothing Then
                Return False
            End If
            If origin_.Equals(pl.origin) = False Then Return False
            If uVector_.Equals(pl.uVector_) = False Then Return False
            If vVector_.Equals(pl.vVector_) = False Then Return False
            Return True
        End Function

        Public Function GetDataSaveObject() As DataSaveClass
            Return New DataSaveClass(Me)
        End Function

        ''' <summary>
        ''' Nothing maps to Nothing. Otherwise the plane is rebuilt from the saved origin and axes.
        ''' </summary>
        Public Shared Function LoadFromSaveObject(data As DataSaveClass) As CoordinatePlane3
            If data Is Nothing Then
                Return Nothing
            Else
                Return DataSaveClass.LoadToCoordinatePlane(data)
            End If
        End Function

        Public Class DataSaveClass
            ''' <summary>
            ''' Creates an empty object to be filled through the properties.
            ''' </summary>
            Public Sub New()
            End Sub

            ''' <summary>
            ''' The normal and offset are not saved because loading recomputes them from u and v.
            ''' </summary>
            Public Sub New(plane As CoordinatePlane3)
                uVector = plane.uVector_.GetDataSaveObject()
                vVector = plane.vVector_.GetDataSaveObject()
                origin = ZaltaLor.Serialization.Point3DP.GetDataPackage(plane.origin_)
            End Sub

            Public Property uVector As Vector3.DataSaveClass
            Public Property vVector As Vector3.DataSaveClass
            Public Property origin As ZaltaLor.Serialization.Point3DP

            Public Shared Function LoadToCoordinatePlane(ByVal data As DataSaveClass) As CoordinatePlane3
                If data Is Nothing Then
                    Return Nothing
                Else
                    ' Goes through the three-argument constructor, so the loaded u and v define
                    ' the normal exactly as in the original.
                    Return New CoordinatePlane3(ZaltaLor.Serialization.Point3DP.LoadFromDataPackage(data.origin), Vector3.LoadFromSaveObject(data.uVector), Vector3.LoadFromSaveObject(data.vVector))
                End If
            End Function

        End Class

    End Class

End Namespace
