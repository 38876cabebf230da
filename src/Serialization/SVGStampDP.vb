' Packages an SVGStamp as its XML text plus its default size, and rebuilds the stamp by parsing
' that text. The parameterless constructor lets the package be created empty and filled through
' its properties. The item constructor copies both values from a stamp.
Imports System.ComponentModel
Imports System.Xml.Linq
Imports ZaltaLor.SVG

Namespace Serialization
    <LicenseProvider(GetType(enc))>
    Partial Public Class SVGStampDP

        Shared Sub New()
            LicenseManager.Validate(GetType(SVGStampDP))
        End Sub

        Public Property XMLData As String

        Public Property DefaultSize As Size

        Public Sub New()
        End Sub

        Public Sub New(item As SVGStamp)
            XMLData = item.XMLString
            DefaultSize = item.DefaultSize
        End Sub

        Public Shared Function GetDataPackage(item As SVGStamp) As SVGStampDP
            ' Delegates to the item constructor, so both ways of packaging copy the same two
            ' values.
            Return New SVGStampDP(item)
        End Function

        Public Shared Function LoadFromDataPackage(dp As SVGStampDP) As SVGStamp
            'Convert a string to xdocument and return a new item
            If dp Is Nothing Then Return Nothing

            ' Parsing the stored string gives the SVGStamp constructor a document tree.
            ' XDocument.Parse throws an XmlException on malformed XML, and nothing here catches
            ' it.
            Dim xDoc As XDocument = XDocument.Parse(dp.XMLData)
            Dim answer As SVGStamp = New SVGStamp(xDoc)
            ' Set after construction, so the package's size replaces any size the constructor
            ' assigned.
            answer.DefaultSize = dp.DefaultSize

            Return answer
        End Function

        Public Shared Function GetAcceptableTypeNames() As String()
            Return New String() {
                NameOf(SVGStamp)
                }
        End Function
    End Class

End Namespace
