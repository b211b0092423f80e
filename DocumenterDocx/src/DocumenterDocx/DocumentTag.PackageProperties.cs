using System;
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
      /// The package is stamped as created and modified at the time it is written, in UTC.
      /// </summary>
      private void ApplyPackageProperties(OpenXmlPackage p) {
        // Update introspected property values in part
        p.PackageProperties.Creator = "class-createdby";
        p.PackageProperties.Revision = "class-lastmodified-by";
        p.PackageProperties.Created = DateTime.UtcNow;
        p.PackageProperties.Modified = DateTime.UtcNow;
        p.PackageProperties.LastModifiedBy = "class-createdby";
      }

    }
}
