Namespace Services
''' <summary>
''' Mirrors the members of System.Random, so an implementation backed by Random can forward each
''' call. Upper bounds are exclusive: Next(1, 7) returns 1 through 6, Next(5, 5) returns 5, and
''' NextDouble never returns 1.0.
''' </summary>
Public Interface IRandomNumberGenerator
    ''' <summary>
    ''' Returns a nonnegative random number.
    ''' </summary>
    ''' <returns>A 32-bit signed integer that is greater than or equal to 0 and less than <see cref="F:System.Int32.MaxValue" />.</returns>
    Function [Next]() As Integer

    ''' <summary>
    ''' Returns a random number within a specified range.
    ''' </summary>
    ''' <param name="minValue">The inclusive lower bound of the random number returned.</param>
    ''' <param name="maxValue">The exclusive upper bound of the random number returned. 
    ''' <paramref name="maxValue" /> must be greater than or equal to <paramref name="minValue" />.</param>
    ''' <returns>A 32-bit signed integer greater than or equal to <paramref name="minValue" /> and less than <paramref name="maxValue" />; 
    ''' that is, the range of return values includes <paramref name="minValue" /> but not <paramref name="maxValue" />. 
    ''' If <paramref name="minValue" /> equals <paramref name="maxValue" />, <paramref name="minValue" /> is returned.</returns>
    ''' <exception cref="T:System.ArgumentOutOfRangeException">
    ''' <paramref name="minValue" /> is greater than <paramref name="maxValue" />.</exception>
    Function [Next](ByVal minValue As Integer, ByVal maxValue As Integer) As Integer

    ''' <summary>
    ''' Returns a nonnegative random number less than the specified maximum.
    ''' </summary>
    ''' <param name="maxValue">The exclusive upper bound of the random number to be generated. 
    ''' <paramref name="maxValue" /> must be greater than or equal to zero.</param>
    ''' <returns>A 32-bit signed integer greater than or equal to zero, and less than <paramref name="maxValue" />; 
    ''' that is, the range of return values ordinarily includes zero but not <paramref name="maxValue" />. 
    ''' If <paramref name="maxValue" /> equals zero, <paramref name="maxValue" /> is returned.</returns>
    ''' <exception cref="T:System.ArgumentOutOfRangeException">
    ''' <paramref name="maxValue" /> is less than zero.</exception>
    Function [Next](ByVal maxValue As Object) As Integer

    ''' <summary>
    ''' Returns a random number between 0.0 and 1.0.
    ''' </summary>
    ''' <returns>A double-precision floating point number that is greater than or equal to 0.0, and less than 1.0.</returns>
    Function NextDouble() As Double
End Interface
End Namespace
