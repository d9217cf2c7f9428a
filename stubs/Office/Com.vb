' Stand-in for COM, which Mono lacks, where the add-in calls it: releasing the stand-in's host objects
' (Marshal.ReleaseComObject / FinalReleaseComObject answer 0 for them; any other object goes to the real
' method) and OLE pictures for button images (AxHost.GetIPictureFromPicture answers a PictureDisp holding
' the image). The methods are patched with Lib.Harmony when the first Outlook Application is made.
Imports System.Drawing
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports HarmonyLib

Namespace Microsoft.Office.Core

    Friend Module ComStandIn

        Friend Sub Install()
            Dim patcher As New Harmony("OfficeStubs.Com")
            Dim release As New HarmonyMethod(GetType(ComStandIn).GetMethod(NameOf(ReleaseOwn), BindingFlags.Public Or BindingFlags.Static))
            patcher.Patch(GetType(Marshal).GetMethod(NameOf(Marshal.ReleaseComObject)), release)
            patcher.Patch(GetType(Marshal).GetMethod(NameOf(Marshal.FinalReleaseComObject)), release)
            patcher.Patch(GetType(AxHost).GetMethod("GetIPictureFromPicture", BindingFlags.NonPublic Or BindingFlags.Static),
                          New HarmonyMethod(GetType(ComStandIn).GetMethod(NameOf(PictureOf), BindingFlags.Public Or BindingFlags.Static)))
        End Sub

        ''' <summary>Runs before the release methods: a stand-in object has no wrapper left (0), and the real
        ''' method is skipped; for any other object the real method runs.</summary>
        Public Function ReleaseOwn(o As Object, ByRef __result As Integer) As Boolean
            If o Is Nothing OrElse o.GetType().Assembly IsNot GetType(ComStandIn).Assembly Then Return True
            __result = 0
            Return False
        End Function

        ''' <summary>Replaces GetIPictureFromPicture.</summary>
        Public Function PictureOf(image As Image, ByRef __result As Object) As Boolean
            __result = New PictureDisp(image)
            Return False
        End Function

    End Module

    ''' <summary>An OLE picture holding an image; the host draws Image.</summary>
    Public Class PictureDisp
        Implements stdole.IPictureDisp
        Private Const PictureTypeBitmap As Short = 1
        Public ReadOnly Property Image As Image

        Friend Sub New(image As Image)
            Me.Image = image
        End Sub

        Public ReadOnly Property Type As Short Implements stdole.IPictureDisp.Type
            Get
                Return PictureTypeBitmap
            End Get
        End Property

        ''' <summary>Width in HIMETRIC (0.01 mm), as OLE measures pictures (at 96 pixels an inch).</summary>
        Public ReadOnly Property Width As Integer Implements stdole.IPictureDisp.Width
            Get
                Return Image.Width * 2540 \ 96
            End Get
        End Property

        Public ReadOnly Property Height As Integer Implements stdole.IPictureDisp.Height
            Get
                Return Image.Height * 2540 \ 96
            End Get
        End Property

        Public ReadOnly Property Handle As Integer Implements stdole.IPictureDisp.Handle
            Get
                Throw New NotSupportedException("No GDI handles here; use Image.")
            End Get
        End Property

        Public Property hPal As Integer Implements stdole.IPictureDisp.hPal
            Get
                Throw New NotSupportedException("No GDI palettes here; use Image.")
            End Get
            Set(value As Integer)
                Throw New NotSupportedException("No GDI palettes here; use Image.")
            End Set
        End Property

        Public Sub Render(hdc As Integer, x As Integer, y As Integer, cx As Integer, cy As Integer, xSrc As Integer, ySrc As Integer, cxSrc As Integer, cySrc As Integer, prcWBounds As IntPtr) Implements stdole.IPictureDisp.Render
            Throw New NotSupportedException("No GDI device contexts here; use Image.")
        End Sub
    End Class

End Namespace
