/*
 * Holds one license text and a flag marking it temporary.
 */
namespace RenveRix
{
    public class LicenseData
    {
        public bool IsTemporary { get; set; }
        public string LicenseText { get; set; }

    }
}
