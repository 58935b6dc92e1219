' Declares small provider contracts: a pop-up control that raises OnPopUpClick with a value and
' exposes that value, and sources of Long identifier sequences for property menu items and
' dimensions. Option Strict Off permits late binding and implicit narrowing in this file.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.BusinessObjects.Solution
Imports OblaTec.BW2Browser.Forms.Solution

Namespace Tools
    Public Interface IPopUpControl
        Event OnPopUpClick(ByVal Value As Object)
        Property Value() As Object
    End Interface

    Public Interface IPropertyMenuItemProvider
        Function GetItemIds() As IEnumerable(Of Long)
    End Interface


    Public Interface IDimensionDataProvider

        ''' <exception cref="ArgumentException">When Dimension does not exists</exception>
        Function GetDimensionIds(ByVal dimensionCode As String) As IEnumerable(Of Long)

        Function GetActiveIdentifierIds(ByVal userId As Long) As IEnumerable(Of Long)

        Function GetActiveDimensionIds(ByVal businessObjectId As Long) As IEnumerable(Of Long)


    End Interface

End Namespace
