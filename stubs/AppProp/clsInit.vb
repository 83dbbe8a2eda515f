' Stand-in for the POS product's application-property component: one class per ProgId that InitApplicationPrep can form, written for VATGenerator's calls only.
Imports System.Runtime.InteropServices

Namespace AppPropRetailVATGen
    <ProgId("AppPropRetailVATGen.clsInit")>
    Public Class clsInit
        Inherits AppPropBase
    End Class
End Namespace

Namespace AppPropFNBVATGen
    <ProgId("AppPropFNBVATGen.clsInit")>
    Public Class clsInit
        Inherits AppPropBase
    End Class
End Namespace

Namespace AppPropDistVATGen
    <ProgId("AppPropDistVATGen.clsInit")>
    Public Class clsInit
        Inherits AppPropBase
    End Class
End Namespace

Namespace AppPropNTVATGen
    <ProgId("AppPropNTVATGen.clsInit")>
    Public Class clsInit
        Inherits AppPropBase
    End Class
End Namespace

Namespace AppPropVATGen
    <ProgId("AppPropVATGen.clsInit")>
    Public Class clsInit
        Inherits AppPropBase
    End Class
End Namespace
