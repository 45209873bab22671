Namespace ValvoVex
	''' <summary>
	''' Const values are compiled into callers, so callers must be rebuilt after a change.
	''' </summary>
	Public Class AssemblyConstants

		Public Const COMPANY_NAME As String = "SyreLia"
		Public Const COPYRIGHT As String = "Copyright © 2001-2021 SyreLia and/or one of its subsidiaries or affiliates. All rights reserved."
		Public Const TRADEMARK As String = "ValvoVex is a trademark of SyreLia"
		Public Const PRODUCT_NAME_DMZ As String = "ValvoVex Transfer"
		Public Const PRODUCT_VERSION As String = "13.0.3.41"

	End Class
End Namespace
