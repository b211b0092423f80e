using System;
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
        DateTime written = DateTime.UtcNow;
        p.PackageProperties.Created = written;
        p.PackageProperties.Modified = written;
        p.PackageProperties.LastModifiedBy = "class-createdby";
      }

    }
}
