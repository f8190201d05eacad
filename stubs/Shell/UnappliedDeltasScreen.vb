' Stand-in for the shell's View/Upload Unapplied Deltas screen (placeholder until the unapplied-delta work lands).
Public Class UnappliedDeltasScreen
End Class
