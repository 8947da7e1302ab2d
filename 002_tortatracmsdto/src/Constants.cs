/*
 * Defines one shared compile-time limit on attachment size.
 */
namespace tortatra.cms.dto
{
    public static class Constants
    {
        /// <summary>
        /// Being const, this value is copied into any code that references it.
        /// </summary>
        public const int MaxAttachmentSize = 120000;
    }
}
