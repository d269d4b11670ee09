// Engine stand-in: the engine's typed calculation failures (independent types: the app's error
// view tests them in a chain, so none may derive from one tested before it).
using System;

namespace PortableSharedClasses.Exceptions
{
    public class InvalidParameterException : Exception
    {
        public InvalidParameterException() { }
        public InvalidParameterException(string message) : base(message) { }
        public InvalidParameterException(string message, Exception inner) : base(message, inner) { }
    }

    public class GeneralDivergenceException : Exception
    {
        public GeneralDivergenceException() { }
        public GeneralDivergenceException(string message) : base(message) { }
        public GeneralDivergenceException(string message, Exception inner) : base(message, inner) { }
    }

    public class UnitOperationCalculationException : Exception
    {
        public UnitOperationCalculationException() { }
        public UnitOperationCalculationException(string message) : base(message) { }
        public UnitOperationCalculationException(string message, Exception inner) : base(message, inner) { }
    }

    public class FlashCalculationException : Exception
    {
        public FlashCalculationException() { }
        public FlashCalculationException(string message) : base(message) { }
        public FlashCalculationException(string message, Exception inner) : base(message, inner) { }
    }

    /// <summary>A flash that did not converge in its iteration limit. Not derived from
    /// FlashCalculationException: the error view tests that type first.</summary>
    public class MaximumFlashIterationsExceededException : Exception
    {
        public MaximumFlashIterationsExceededException() { }
        public MaximumFlashIterationsExceededException(string message) : base(message) { }
        public MaximumFlashIterationsExceededException(string message, Exception inner) : base(message, inner) { }
    }
}
