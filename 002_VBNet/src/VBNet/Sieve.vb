' Benchmarks a Sieve of Eratosthenes by rerunning it MAXITER times over 0 to MAXITER, then prints
' the prime count and elapsed milliseconds.
Namespace VBNet
Module Sieve

    Private Const MAXITER As Integer = 50000

    Sub Main()
        ' The array bound is inclusive, so indices run 0 to MAXITER.
        Dim flags(MAXITER) As Integer
        Dim iter, i, k, count As Integer
        Dim T As Double, delta As Double
        Console.WriteLine(Str(MAXITER) + " iterations")

        T = Timer()
        For iter = 1 To MAXITER
            count = 0
            For i = 0 To MAXITER
                flags(i) = 0
            Next i

            For i = 2 To MAXITER
                If (flags(i) = 0) Then
                    count = count + 1
                    ' Marks multiples from 2i, e.g. i=3 marks 6, 9, 12.
                    For k = i + i To MAXITER Step i
                        flags(k) = 1
                    Next k
                End If
            Next i
        Next iter

        delta = Timer()

        ' Timer gives seconds, so multiplying by 1000 gives ms.
        Console.WriteLine(Str(count) + " primes in " + Str(Int((delta - T) * 1000)) + " ms.")
        Console.ReadKey()

    End Sub
End Module
End Namespace
