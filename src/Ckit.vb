''' <summary>
''' The program's start. It connects to SOLIDWORKS and runs the data compaction only when the
''' licence check passes.
''' </summary>
Module Ckit

    Public swApplication As SolidWorks.Interop.sldworks.SldWorks

    Public Sub Main()
        If LicCheck(True) = False Then
            Exit Sub
        End If
        swApplication = CreateObject("SldWorks.Application")
        Form7.ShowDialog()
    End Sub

End Module
