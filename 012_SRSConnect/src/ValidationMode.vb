''' <summary>
''' The portal's ClientValidationMode setting: Standard (0) signs users in from their Windows
''' identity and sends everyone else to logon1.aspx; StandardAndCookies (1) checks a username and
''' password, remembers the sign-in in the versaPortal cookie and lets guests in.
''' </summary>
Public Enum ValidationMode
    Standard = 0
    StandardAndCookies = 1
End Enum
