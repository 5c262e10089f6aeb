Public Module MathFunctions


	''' <summary>
	''' Tests a number to see if it is positive
	''' </summary>
	''' <param name="x">Number to be tested</param>
	''' <returns>Returns true if number is positive, false if negative</returns>
	''' <remarks>Numbers = 0 are treated as NOT positive</remarks>
	Public Function PositiveNumber(ByVal x As Double) As Boolean
		' Zero, negative and NaN fall through to the default result False.
		If x > 0 Then Return True
	End Function

	''' <summary>
	''' Tests a number to see if it is odd
	''' </summary>
	''' <param name="x">Integer to be tested</param>
	''' <returns> Returns TRUE if x is an odd integer; FALSE if x is an even integer</returns>
	''' <remarks>due to logic of this function can not test the ODD status of real numbers</remarks>
	Public Function IntegerIsOdd(ByVal x As Integer) As Boolean
		' x / 2 is floating division, so an odd x leaves a fraction. For example, 7 / 2 = 3.5
		' differs from Int = 3, and -7 / 2 = -3.5 differs from Int = -4.
		If (x / 2) <> Int(x / 2) Then Return True
	End Function

	''' <summary>
	''' Tests a number to see if it is even
	''' </summary>
	''' <param name="x">Integer to be tested</param>
	''' <returns>Returns TRUE if x is an even integer; FALSE if x is an odd integer</returns>
	''' <remarks>due to logic of this function can not test the EVEN status of real numbers</remarks>
	Public Function IntegerIsEven(ByVal x As Integer) As Boolean
		' Even values divide exactly; every other value falls through to False.
		If (x / 2) = Int(x / 2) Then Return True
	End Function

	''' <summary>
	''' Returns the smaller of two numbers
	''' </summary>
	Public Function Minimum(ByVal x As Double, ByVal y As Double) As Double
		If x < y Then Return x
		Return y
	End Function

	''' <summary>
	''' Returns the larger of two numbers
	''' </summary>
	Public Function Maximum(ByVal x As Double, ByVal y As Double) As Double
		If x > y Then Return x
		Return y
	End Function

End Module
