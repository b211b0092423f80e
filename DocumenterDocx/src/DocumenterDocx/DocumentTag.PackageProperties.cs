using System.Xml;
using DocumentFormat.OpenXml.Packaging;
using A = DocumentFormat.OpenXml.Drawing;
using DW = DocumentFormat.OpenXml.Drawing.Wordprocessing;
using PIC = DocumentFormat.OpenXml.Drawing.Pictures;
using DocumentFormat.OpenXml.Validation;

namespace DocumenterDocx
{
    public sealed partial class DocumentTag
    {
      /// <summary>
      /// RoundtripKind keeps the zone in the text: a trailing Z gives a UTC value, an offset gives
      /// local time, and no zone gives Unspecified.
      /// </summary>
      private void ApplyPackageProperties(OpenXmlPackage p) {
        // Update introspected property values in part
        p.PackageProperties.Creator = "class-createdby";
        p.PackageProperties.Revision = "class-lastmodified-by";
        p.PackageProperties.Created = XmlConvert.ToDateTime("class-created-time", XmlDateTimeSerializationMode.RoundtripKind);
        p.PackageProperties.Modified = XmlConvert.ToDateTime("class-lastmod-time", XmlDateTimeSerializationMode.RoundtripKind);
        p.PackageProperties.LastModifiedBy = "class-createdby";
      }

    }
}
