' A plain stand-in for the game's script host (GTA.Math), written for this project; not the real host.

Namespace GTA.Math

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Private Shared ReadOnly Rnd As New Random()

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property Zero As Vector3
            Get
                Return New Vector3(0, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property WorldUp As Vector3
            Get
                Return New Vector3(0, 0, 1)
            End Get
        End Property
        Public Shared ReadOnly Property WorldDown As Vector3
            Get
                Return New Vector3(0, 0, -1)
            End Get
        End Property
        Public Shared ReadOnly Property WorldNorth As Vector3
            Get
                Return New Vector3(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property WorldEast As Vector3
            Get
                Return New Vector3(1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeRight As Vector3
            Get
                Return New Vector3(1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeLeft As Vector3
            Get
                Return New Vector3(-1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeFront As Vector3
            Get
                Return New Vector3(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeBack As Vector3
            Get
                Return New Vector3(0, -1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeTop As Vector3
            Get
                Return New Vector3(0, 0, 1)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeBottom As Vector3
            Get
                Return New Vector3(0, 0, -1)
            End Get
        End Property

        Public Function Length() As Single
            Return CSng(System.Math.Sqrt(X * X + Y * Y + Z * Z))
        End Function

        Public Function DistanceTo(position As Vector3) As Single
            Return (position - Me).Length()
        End Function

        Public Shared Function Normalize(v As Vector3) As Vector3
            Dim l As Single = v.Length()
            If l = 0 Then Return Zero
            Return New Vector3(v.X / l, v.Y / l, v.Z / l)
        End Function

        Public Function Around(distance As Single) As Vector3
            Dim a As Double
            SyncLock Rnd
                a = Rnd.NextDouble() * 2 * System.Math.PI
            End SyncLock
            Return Me + New Vector3(CSng(System.Math.Cos(a)), CSng(System.Math.Sin(a)), 0) * distance
        End Function

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator *(v As Vector3, s As Single) As Vector3
            Return New Vector3(v.X * s, v.Y * s, v.Z * s)
        End Operator
        Public Shared Operator *(s As Single, v As Vector3) As Vector3
            Return New Vector3(v.X * s, v.Y * s, v.Z * s)
        End Operator
        Public Shared Operator =(a As Vector3, b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Vector3, b As Vector3) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Vector3 AndAlso Me = DirectCast(obj, Vector3)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return X.GetHashCode() Xor Y.GetHashCode() << 2 Xor Z.GetHashCode() >> 2
        End Function
        ''' <summary>
        ''' Formats as (x, y, z) with one decimal in the invariant culture; the real host's Vector3
        ''' prints X:, Y: and Z: labels in the current culture instead.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.0}, {1:0.0}, {2:0.0})", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector2
        Public X As Single
        Public Y As Single

        Public Sub New(x As Single, y As Single)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

End Namespace
