Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.CabineTRACK.CALVENEX

''' <summary>
''' Decodes a CALVENEX tag URI or tag hex ("PPPP:EEEE…") given on the command line through the
''' registered tag factories and prints its class, fields, URI and hex.
''' </summary>
Module Program
	Function Main(Args As String()) As Integer
		CALVENEX96Factory.Register()
		CALVENEXBayTagFactory.Register()
		CALVENEXEmployeeFactory.Register()
		CALVENEXPlacardFactory.Register()

		If Args.Length <> 1 Then
			Console.Error.WriteLine("usage: TagDecode.exe <tag URI or tag hex>")
			Return 2
		End If
		Dim Tag As EPCEncoding = Nothing
		If Not EPCEncoding.TryParse(Args(0), Tag) Then
			Console.Error.WriteLine("Not a tag any registered factory takes: " & Args(0))
			Return 1
		End If

		Console.WriteLine("Class: " & Tag.GetType().Name)
		For Each p As PropertyInfo In Tag.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
			If p.CanRead AndAlso p.GetIndexParameters().Length = 0 Then Console.WriteLine("  {0} = {1}", p.Name, p.GetValue(Tag))
		Next
		Console.WriteLine("URI:   " & CType(Tag, String))
		Console.WriteLine("Hex:   " & Tag.TagHex)
		Return 0
	End Function
End Module
