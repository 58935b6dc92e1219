// Stand-in for DevExpress.Utils.DxImageUri (no registry serves DevExpress): the name of an image
// in DevExpress's own image gallery. The gallery's images are not held here, so a control given
// only such a name shows no image.
namespace DevExpress.Utils
{
    public class DxImageUri
    {
        public DxImageUri(string uri)
        {
            Uri = uri;
        }

        public string Uri { get; set; }

        public static explicit operator DxImageUri(string uri) => new DxImageUri(uri);

        public override string ToString() => Uri;
    }
}
