' Caches loaded XML documents by file name, with a registry switch that bypasses the cache. On a
' miss, ItemSafe loads the file, flags it as from disk, sets its URN to the file name and stores
' it, so later calls return the same instance. With AlwaysReloadFiles set, each call loads a fresh
' document and nothing is stored.
Imports BExCommon.BExLogServices
Imports BExCommon.BExFileServices
Imports BExCommon.BExCommonServices
Imports BExCommon.BExStringServices
Imports BExCommon.BExRegistryServices
Imports mshtml
Imports MSXML2

Namespace BExXMLServices

Public Class BExXMLDocDictionary
    Inherits Hashtable
    Private Shared cAlwaysReloadFiles As Boolean = False

    ''' <summary>
    ''' Runs once before the class is first used, so changing the registry value later has no effect
    ''' on the running process.
    ''' </summary>
    Shared Sub New() 'Shared constructor sets cAlwaysReloadFiles to always load files from disk. This is used to assure that during development, Documents are not found in the DB version.
        cAlwaysReloadFiles = RegistryGetBool("BEX", "AlwaysReloadFiles", False)

    End Sub
	
			
    Public Function ItemSafe(ByVal fn As String) As BExXMLDoc
		If cAlwaysReloadFiles Then
            ItemSafe = New BExXMLDoc
            ItemSafe.LoadFile(fn)
        Else
			If Not ContainsKey(fn) Then
				Dim oObj As New BExXMLDoc
				oObj.LoadFile(fn)
                oObj.OrigOnDisk = True
                oObj.SetUrn(fn)
                AddSafe(fn, oObj)
			End If
        	ItemSafe = CType(Item(fn), BExXMLDoc)
		End If
    End Function


    ''' <summary>
    ''' Removes any existing entry first, so a duplicate key replaces the document instead of
    ''' throwing.
    ''' </summary>
    Public Sub AddSafe(ByVal key As String, ByVal Doc As BExXMLDoc)
        If MyBase.ContainsKey(key) Then
            MyBase.Remove(key)
        End If
        Me.Add(key, Doc)
    End Sub


    ''' <summary>
    ''' Throws on a duplicate key, as Hashtable.Add does; use AddSafe to replace.
    ''' </summary>
    Public Overloads Sub Add(ByVal key As String, ByVal Doc As BExXMLDoc)
        MyBase.Add(key, Doc)
        If Doc.OrigOnDisk AndAlso key <> Doc.URN Then
        End If
    End Sub

End Class

Public Class BExXMLDocHistory
    Inherits CollectionBase


End Class

End Namespace
