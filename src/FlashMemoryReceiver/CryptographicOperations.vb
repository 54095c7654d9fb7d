Imports System.Runtime.CompilerServices

''' <summary>
''' .NET Framework 4.8 has no public CryptographicOperations, so the receiver carries the one member
''' it calls. The comparison always walks every byte, so its time does not reveal how many leading
''' bytes matched.
''' </summary>
Public NotInheritable Class CryptographicOperations

    <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
    Public Shared Function FixedTimeEquals(left As Byte(), right As Byte()) As Boolean
        If left.Length <> right.Length Then
            Return False
        End If

        Dim difference As Integer = 0

        For index As Integer = 0 To left.Length - 1
            difference = difference Or (left(index) Xor right(index))
        Next

        Return difference = 0
    End Function

End Class
