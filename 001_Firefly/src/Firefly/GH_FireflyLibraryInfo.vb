Imports System.Drawing
Imports Grasshopper.Kernel

Namespace Firefly
''' <summary>
''' Library metadata that Grasshopper reads to describe this assembly.
''' </summary>
Public Class GH_FireflyLibraryInfo
    Inherits GH_AssemblyInfo

    Public Overrides ReadOnly Property AssemblyName() As String 'This also appears as the library name in the GH User Object window
        Get
            Return "Firefly.Core"
        End Get
    End Property

    Public Overrides ReadOnly Property AssemblyDescription() As String
        Get

            ' The pieces are concatenated into one string. Each continuation starts with a space
            ' so the sentences do not run together.
            Return "Firefly is a set of comprehensive software tools dedicated to bridging the gap" +
            " between Grasshopper (a free plug-in for Rhino), the Arduino micro-controller, the internet and beyond." +
            " It allows near real-time data flow between the digital and physical worlds, and will read/write data to/from internet feeds, remote sensors and more."
        End Get
    End Property

    Public Overrides ReadOnly Property AssemblyVersion() As String
        Get

            ' Returned as plain text; nothing here parses or compares it.
            Return "1.0069"
        End Get
    End Property

    Public Overrides ReadOnly Property AssemblyLicense() As GH_LibraryLicense
        Get
            ' The license is given as a number cast to the enum, and VB does not check that the
            ' number names a defined member.
            Return CType(3, GH_LibraryLicense)
        End Get
    End Property

    ''' <summary>
    ''' This has to be done through a bitmap and not a property apparently as it needs to 
    ''' be in 24x24 pixels
    ''' </summary>
    Public Overrides ReadOnly Property AssemblyIcon() As System.Drawing.Bitmap
        Get

            Return My.Resources.Firefly_logo2
        End Get
    End Property


    Public Overrides ReadOnly Property AuthorName() As String
        Get
            Return "Sample Author (Sample Studio)"
        End Get
    End Property

    Public Overrides ReadOnly Property AuthorContact() As String
        Get
            Return "http://www.sample-vendor.example"
        End Get
    End Property

End Class

End Namespace
