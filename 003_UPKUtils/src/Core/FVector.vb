Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace Core
    Public Class FVector
        Inherits FileDataBase

#Region "Public Properties"

        Public Property X As Single

        Public Property Y As Single

        Public Property Z As Single

        Public Property StringValue As String

        ''' <summary>
        ''' True when all three components are zero.
        ''' </summary>
        Public ReadOnly Property IsNull As Boolean
            Get
                Return X = 0 AndAlso Y = 0 AndAlso Z = 0
            End Get
        End Property

#End Region

#Region "Constructors"

        Public Sub New()
        End Sub

        Public Sub New(x As Single, y As Single, z As Single)
            Update(x, y, z)
        End Sub

#End Region

#Region "Public Methods"

        Public Sub Update(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
            StringValue = $"X:{X}, Y:{Y} Z:{Z}"
        End Sub

        ''' <summary>
        ''' Each component rounded up to the next whole number, e.g. (1.2, -1.5, 3) gives (2, -1, 3).
        ''' </summary>
        Public Function RoundCeiling() As FVector
            Return New FVector(CSng(Math.Ceiling(X)), CSng(Math.Ceiling(Y)), CSng(Math.Ceiling(Z)))
        End Function

        Public Function ToVectorHalf() As FVectorHalf
            Return New FVectorHalf(X, Y, Z)
        End Function

        ''' <summary>
        ''' The smallest value of each component, taken separately, so the result need not be one of
        ''' the vectors.
        ''' </summary>
        Public Shared Function Min(vectors As IEnumerable(Of FVector)) As FVector
            Return New FVector(vectors.Min(Function(v) v.X), vectors.Min(Function(v) v.Y), vectors.Min(Function(v) v.Z))
        End Function

        Public Shared Function Max(vectors As IEnumerable(Of FVector)) As FVector
            Return New FVector(vectors.Max(Function(v) v.X), vectors.Max(Function(v) v.Y), vectors.Max(Function(v) v.Z))
        End Function

        Public Shared Function Cross(a As FVector, b As FVector) As FVector
            Return New FVector(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
        End Function

        Public Shared Function Dot(a As FVector, b As FVector) As Single
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function

#End Region

#Region "Operators"

        ' Component-wise arithmetic. The Single forms apply the same number to all three
        ' components; Integer arguments widen to them.
        Public Shared Operator +(a As FVector, b As FVector) As FVector
            Return New FVector(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(a As FVector, b As FVector) As FVector
            Return New FVector(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(a As FVector, b As FVector) As FVector
            Return New FVector(a.X * b.X, a.Y * b.Y, a.Z * b.Z)
        End Operator

        Public Shared Operator /(a As FVector, b As FVector) As FVector
            Return New FVector(a.X / b.X, a.Y / b.Y, a.Z / b.Z)
        End Operator

        Public Shared Operator +(a As FVector, value As Single) As FVector
            Return New FVector(a.X + value, a.Y + value, a.Z + value)
        End Operator

        Public Shared Operator -(a As FVector, value As Single) As FVector
            Return New FVector(a.X - value, a.Y - value, a.Z - value)
        End Operator

        Public Shared Operator *(a As FVector, value As Single) As FVector
            Return New FVector(a.X * value, a.Y * value, a.Z * value)
        End Operator

        Public Shared Operator /(a As FVector, value As Single) As FVector
            Return New FVector(a.X / value, a.Y / value, a.Z / value)
        End Operator

#End Region

#Region "Overrides"

        ''' <summary>
        ''' Three 4-byte floats, 12 bytes, matching GetCalculatedLocalDataSize. They are read in the
        ''' reader's byte order.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            X = reader.ReadSingle()
            Y = reader.ReadSingle()
            Z = reader.ReadSingle()

            ' StringValue is set here and by Update, and ToString returns Nothing before either.
            StringValue = $"X:{X}, Y:{Y} Z:{Z}"
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            writer.WriteSingle(X)
            writer.WriteSingle(Y)
            writer.WriteSingle(Z)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            Return 12L
        End Function

        Public Overrides Function ToString() As String
            Return StringValue
        End Function

        ''' <summary>
        ''' Vectors with the same coordinates are equal: FBXFile.Write merges vertices and HalfEdge
        ''' pairs edges by position, and BoneBase compares bone translations to a precision.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, FVector)
            Return other IsNot Nothing AndAlso X = other.X AndAlso Y = other.Y AndAlso Z = other.Z
        End Function

        Public Overloads Function Equals(other As FVector, decimals As Int32) As Boolean
            Return other IsNot Nothing AndAlso Numerics.AreEqual(X, other.X, decimals) AndAlso Numerics.AreEqual(Y, other.Y, decimals) AndAlso Numerics.AreEqual(Z, other.Z, decimals)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HashCode.Combine(X, Y, Z)
        End Function

#End Region

    End Class
End Namespace
