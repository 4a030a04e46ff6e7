Namespace RenleTro.RFID.EPCglobal.TDS

	''' <summary>
	''' Root type of every decoded tag. As text (ToString, or CType to String) a tag is its URI
	''' when it has one, else its tag hex.
	''' </summary>
	Public MustInherit Class EPCEncoding

		''' <summary>The URI up to the encoding string, e.g. "urn:mellelio:tag:calvenex-96:"; Nothing when the tag has no URI form.</summary>
		Public MustOverride ReadOnly Property UriTagPrefix() As String

		''' <summary>The URI body after UriTagPrefix.</summary>
		Public MustOverride Function GetEncodingString() As String

		''' <summary>The PC word and EPC words as hex, "PPPP:EEEE…".</summary>
		Public MustOverride ReadOnly Property TagHex() As String

		Public Overrides Function ToString() As String
			Dim prefix As String = Me.UriTagPrefix
			If prefix Is Nothing Then Return Me.TagHex
			Return prefix & Me.GetEncodingString()
		End Function

		Public Shared Narrowing Operator CType(ByVal Tag As EPCEncoding) As String
			If Tag Is Nothing Then Return Nothing
			Return Tag.ToString()
		End Operator

#Region "Parsing through the registered factories"

		''' <summary>Takes a tag URI or a tag hex ("PPPP:EEEE…" or "PPPPEEEE…").</summary>
		Public Shared Function TryParse(ByVal Text As String, ByRef Tag As EPCEncoding) As Boolean
			Tag = NonEPCTagFactory.Instance.TagFromUri(Text)
			If Tag Is Nothing Then Tag = NonEPCTagFactory.Instance.TagFromHex(Text)
			Return Tag IsNot Nothing
		End Function

		Public Shared Function TryParseTagHex(ByVal TagHex As String, ByRef Tag As EPCEncoding) As Boolean
			Tag = NonEPCTagFactory.Instance.TagFromHex(TagHex)
			Return Tag IsNot Nothing
		End Function

		Public Shared Function TryParseRawURI(ByVal Uri As String, ByRef Tag As EPCEncoding) As Boolean
			Tag = NonEPCTagFactory.Instance.TagFromUri(Uri)
			Return Tag IsNot Nothing
		End Function

#End Region

#Region "URI constants"

		Public NotInheritable Class Parsing
			Public Const TagEncodingPrefix As String = "urn:mellelio:tag:"
			Public Const CALVENEXBayTagTagEncodingRegexPattern As String = "^(?i)urn:mellelio:tag:calvenex-baytag:(?-i)(1)\.(2)\.[0-9A-Z]{1}\.[0-9A-Z]{2}\.[0-9]{2}\.[0-9]{2}\.[0-9]{3}\.[0-9]{3}$"
			''' <summary>Index of the body among the ":"-separated parts of a tag URI.</summary>
			Public Const SchemeSpecificPartFilterValueSection As Integer = 4
			' Indices among the "."-separated elements of a bay tag body (0 and 1 are header and subheader).
			Public Const BayTagWarehouseSectionIndex As Integer = 2
			Public Const BayTagAisleSectionIndex As Integer = 3
			Public Const BayTagBayIndex As Integer = 4
			Public Const BayTagShelfIndex As Integer = 5
			Public Const BayTagSlotIndex As Integer = 6
			Public Const BayTagAntennaConfigIndex As Integer = 7
		End Class

		Public NotInheritable Class Strings
			Public Const SchemeSpecificPartsDelimiter As Char = ":"c
			Public Const FilterValueSectionElementsDelimiter As Char = "."c
		End Class

		Public NotInheritable Class Patterns
			Public Const NumericWarehouseRefPattern As String = "^[0-9A-Z]$"
			Public Const AlphanumericAisleRefPattern As String = "^[0-9A-Z]{2}$"
		End Class

#End Region

	End Class

	''' <summary>Shared parse entry points under the names callers use.</summary>
	Public NotInheritable Class EPCEngine

		Public Shared Function ParseTagDataHex(ByVal TagHex As String, ByRef Tag As EPCEncoding) As Boolean
			Return EPCEncoding.TryParseTagHex(TagHex, Tag)
		End Function

		Public Shared Function ParseTagEncodingURI(ByVal Uri As String, ByRef Tag As EPCEncoding) As Boolean
			Return EPCEncoding.TryParseRawURI(Uri, Tag)
		End Function

	End Class

End Namespace
