' Looks up localized strings for a single culture chosen when the object is built. The constructor
' sets the culture and the resource manager. GS then reads one resource by name through them and
' never throws to its caller.
Imports System.Globalization
Imports System.IO.Ports
Imports System.Resources
Imports System.Reflection
Imports Zensys.ZWave

Namespace HSPI_ZWave
''' <summary>
''' Reads localized strings from this assembly's RensaTra.Resources for one culture fixed at
''' construction.
''' </summary>
Friend Class HSResCode
	Private mvarRM As ResourceManager = Nothing
	Private mvarCult As CultureInfo
	Public Sub New(ByVal Cult As CultureInfo)
		' A culture is required because GS passes it on every lookup.
		If Cult Is Nothing Then Throw New Exception("The Culture information MUST be supplied when initializing this class.")
		mvarCult = Cult
		Try
			mvarRM = New ResourceManager("RensaTra.Resources", Assembly.GetExecutingAssembly())
		Catch ex As Exception
			' If construction fails, mvarRM stays Nothing, and each later GS call ends up
			' returning the "Error getting resource" text.
			Util.LogError("Error starting Resource Manager - messages may not display properly: " & ex.Message, Nothing, "")
		End Try
	End Sub
	Friend Function GS(ByRef TagName As String) As String
		If TagName Is Nothing Then Return ""
		If Util.StringIsNullOrEmpty(TagName) Then Return ""
		Try
			' Returns Nothing when the resource set exists but lacks this name.
			Return mvarRM.GetString(TagName, mvarCult)
		Catch mex As MissingManifestResourceException
			' No resource set was found for the culture, so the tag name itself is shown instead.
			Return TagName
		Catch ex As Exception
			Return "Error getting resource: " & ex.Message
		End Try
	End Function
End Class
End Namespace
