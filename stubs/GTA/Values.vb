' Stand-in for the game's .NET script host API (not the real one): positions, models, rooms and
' the metadata that entities carry. The world is flat with its ground at Z = 0.
Namespace GTA

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(ByVal X As Single, ByVal Y As Single, ByVal Z As Single)
            Me.X = X : Me.Y = Y : Me.Z = Z
        End Sub

        Public ReadOnly Property ToGround As Vector3
            Get
                Return New Vector3(X, Y, 0)
            End Get
        End Property

        ''' <summary>A random point on the ground at Distance from this one.</summary>
        Public Function Around(ByVal Distance As Single) As Vector3
            Dim A As Double = World.Rand.NextDouble() * 2 * System.Math.PI
            Return New Vector3(CSng(X + Distance * System.Math.Cos(A)), CSng(Y + Distance * System.Math.Sin(A)), 0)
        End Function

        Public Function DistanceTo(ByVal Other As Vector3) As Single
            Return CSng(System.Math.Sqrt((X - Other.X) ^ 2 + (Y - Other.Y) ^ 2 + (Z - Other.Z) ^ 2))
        End Function

        Public Function DistanceTo2D(ByVal Other As Vector3) As Single
            Return CSng(System.Math.Sqrt((X - Other.X) ^ 2 + (Y - Other.Y) ^ 2))
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "X:{0:0.##} Y:{1:0.##} Z:{2:0.##}", X, Y, Z)
        End Function

        Public Shared Operator =(ByVal A As Vector3, ByVal B As Vector3) As Boolean
            Return A.X = B.X AndAlso A.Y = B.Y AndAlso A.Z = B.Z
        End Operator

        Public Shared Operator <>(ByVal A As Vector3, ByVal B As Vector3) As Boolean
            Return Not A = B
        End Operator
    End Structure

    ''' <summary>A model is known by its name; a model with no name is not valid.</summary>
    Public Structure Model
        Public ReadOnly Name As String

        Public Sub New(ByVal Name As String)
            Me.Name = If(Name, "").Trim.ToUpperInvariant
        End Sub

        Public ReadOnly Property Hash As Integer
            Get
                If String.IsNullOrEmpty(Name) Then Return 0
                Dim H As Integer = 17
                For Each C As Char In Name
                    H = CInt((CLng(H) * 31 + AscW(C)) And &H7FFFFFFF)
                Next
                Return H
            End Get
        End Property

        Public ReadOnly Property isValid As Boolean
            Get
                Return Not String.IsNullOrEmpty(Name)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return If(Name, "")
        End Function

        Public Shared Operator =(ByVal A As Model, ByVal B As Model) As Boolean
            Return String.Equals(If(A.Name, ""), If(B.Name, ""))
        End Operator

        Public Shared Operator <>(ByVal A As Model, ByVal B As Model) As Boolean
            Return Not A = B
        End Operator
    End Structure

    Public Class Room
        Public ReadOnly Name As String

        Public Sub New(ByVal Name As String)
            Me.Name = Name
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>Holds what is set on it and gives it back.</summary>
    Public Class Metadata
        Public Property Blip As Object
        Public Property Car As Object
        Public Property Ped As Object
        Public Property BlipType As Object
    End Class

End Namespace
