' Adds to the framework's region names six string constants for the cabling module's views. Being
' Const, their values are compiled into every caller.
Imports TORRANOR.Framework.Core

Public Class Regions
    Inherits TORRANOR.Framework.Core.Regions

    Public Const Verkabelung_Main As String = "Verkabelung_Main"
    Public Const CPEdit As String = "CPEdit"
    Public Const Dependency_DEPPanel As String = "Dependency_DEPPanel"
    Public Const DependencyTree As String = "DependencyTree"
    Public Const ElementAssigns As String = "ElementAssigns"
    Public Const LIEGTree As String = "LIEGTree"


End Class
