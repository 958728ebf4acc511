Imports System.Security.Cryptography

' A password is kept as "salt:hash" in Base64: PBKDF2 with SHA-256 over a random salt, never as typed.
Public Module PasswordHash

	Private Const mintIterations As Integer = 100000

	Public Function HashPassword(ByVal strPassword As String) As String
		Dim objKey As New Rfc2898DeriveBytes(strPassword, 16, mintIterations, HashAlgorithmName.SHA256)
		Return Convert.ToBase64String(objKey.Salt) & ":" & Convert.ToBase64String(objKey.GetBytes(32))
	End Function

	Public Function VerifyPassword(ByVal strPassword As String, ByVal strStored As String) As Boolean
		Dim strParts() As String = strStored.Split(":"c)
		Dim objKey As New Rfc2898DeriveBytes(strPassword, Convert.FromBase64String(strParts(0)), mintIterations, HashAlgorithmName.SHA256)
		Return Convert.ToBase64String(objKey.GetBytes(32)) = strParts(1)
	End Function

End Module
