/*
 * Declares a sealed partial class that outside code cannot instantiate.
 */
namespace Galrelin.MSCRM.SDK
{
    public sealed partial class ErrorCodes
    {
        /// <summary>
        /// Private, so only the class itself can create instances.
        /// </summary>
        private ErrorCodes() { }
    }
}
