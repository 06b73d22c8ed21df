''' <summary>
''' Small integer generator whose state is value, mix and twist. Every nextInt call updates all
''' three.
''' </summary>
Friend Class Rand
    Private value As Integer
    Private mix As Integer = 51651237
    Private twist As Integer = 895213268

    Public Sub New()
        MyBase.New()
        setSeed(Date.Now.Ticks)
    End Sub

    'Seed this random number object with a known value
    Public Sub setSeed(ByVal seed As Integer)
        seed = seed Xor (seed >> 15)
        ' The warm-up loop below runs (seed And &H7FFF) + 1 times, at most 32768.
        value = &H9417B3AF Xor seed

        'This for loop can be commented out to make the generator faster.
        'However, the first iterate tends to have a poor (higher) correlation
        For j As Integer = (seed And &H7FFF) To 0 Step -1
            value += 1812433253 * seed + j
        Next j
    End Sub

    'Get the next random number from this generator.
    Public Function nextInt() As Integer
        Dim v1, v2 As Integer
        v1 = value - twist
        v1 = (v1 Xor v1 << 7) Xor twist
        v1 = v1 Xor (value >> 10) Xor mix

        mix = mix Xor (twist << 3) Xor value
        v2 = twist - mix
        twist = twist Xor (value >> 9) Xor v1
        v2 = v2 Xor (twist << 3) Xor mix

        v2 = (v2 Xor (v1 >> 11)) Xor twist

        value = value + v2

        ' The sign bit is cleared, so results range from 0 to Integer.MaxValue.
        Return value And Integer.MaxValue
    End Function
End Class
