' The library's entry for the host, which loads and lists a plug-in through its GH_AssemblyInfo.
Public Class LunchBoxInfo
    Inherits Grasshopper.Kernel.GH_AssemblyInfo
End Class
