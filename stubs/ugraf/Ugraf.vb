' Stand-in for NX's main program ugraf.exe: it does nothing and carries the file version of
' NX 2306, which is all that VersLib reads of it. It builds into the stand-in install
' stubs/NX2306/NXBIN.
Module Ugraf
    Sub Main()
    End Sub
End Module
