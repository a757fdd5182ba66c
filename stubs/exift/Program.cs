// Stand-in for exift.x, the ExifTool-style metadata tool that uMark starts beside uMark.exe after it
// writes each JPEG or TIFF photo (MainWindow.SaveImageOfControl). No registry serves that tool, so this
// small console program carries out the command lines uMark builds, and hands the reading and writing of
// the metadata to the TagLibSharp package:
//
//   exift.x -overwrite_original -all= -tagsFromFile "SOURCE" [-TAG ...] [-Orientation=1] [-n] [-geotag=]
//           [-TAG="VALUE" ...] "TARGET"
//
//   -all=               clears every tag of TARGET (EXIF, XMP and the rest the package knows), but
//                       for a TIFF target keeps the IFD0 entries that describe its own image data
//                       (its strips are carried over whether their offsets and byte counts are
//                       SHORT or LONG)
//   -tagsFromFile SRC   copies the tags of SRC into TARGET: all EXIF (IFD0 with its EXIF and GPS
//                       directories, not the entries that describe the image data) and all XMP, or,
//                       when bare -TAG names follow, only those tags
//   -Orientation=1      resets the orientation (EXIF, and XMP where the copied XMP has it)
//   -geotag=            leaves out the location: the GPS directory and the XMP exif:GPS* properties
//   -TAG=VALUE          writes that tag where the package can write it (see Tags below)
//   -overwrite_original, -n
//                       accepted: TARGET is always changed in place, no TARGET_original copy is left,
//                       and values are written as given
//
// Skipped, because the package can read IPTC (IIM) datasets but cannot write them: the IPTC-only tags
// by-line, by-linetitle and CopyrightNotice (as copies and as -TAG=VALUE), and the source's IPTC block
// as a whole. The EXIF thumbnail directory (IFD1) and the JPEG comment are not copied either. Each
// skipped tag is named on standard error. Exit code 0 when TARGET was saved, 1 otherwise.
using System;
using System.Collections.Generic;
using TagLib;
using TagLib.IFD;
using TagLib.Xmp;

namespace Exift
{
    public static class Program
    {
        private const string IptcCoreNs = "http://iptc.org/std/Iptc4xmpCore/1.0/xmlns/";
        private const string PlusNs = "http://ns.useplus.org/ldf/xmp/1.0/";
        private const ushort OrientationTag = 0x0112;
        private const ushort GpsDirectoryTag = 0x8825;
        private const ushort XmpEntryTag = 0x02BC;
        private const ushort IptcEntryTag = 0x83BB;
        private const ushort StripOffsetsTag = 0x0111;
        private const ushort StripByteCountsTag = 0x0117;

        /// <summary>Where a tag lives: an EXIF IFD0 text tag, an XMP property, or a field of the XMP
        /// structure Iptc4xmpCore:CreatorContactInfo.</summary>
        private sealed class Tag
        {
            public ushort Exif;
            public string Ns, Name, ContactField;
            public XmpNodeType Type;
        }

        private static Tag Exif(ushort tag) { return new Tag { Exif = tag }; }
        private static Tag Xmp(string ns, string name, XmpNodeType type) { return new Tag { Ns = ns, Name = name, Type = type }; }
        private static Tag Contact(string field) { return new Tag { ContactField = field }; }

        private static readonly Dictionary<string, Tag> Tags = new Dictionary<string, Tag>(StringComparer.OrdinalIgnoreCase)
        {
            { "Artist", Exif(0x013B) },
            { "Copyright", Exif(0x8298) },
            { "Orientation", Exif(OrientationTag) },
            { "Creator", Xmp(XmpTag.DC_NS, "creator", XmpNodeType.Seq) },
            { "Rights", Xmp(XmpTag.DC_NS, "rights", XmpNodeType.Alt) },
            { "AuthorsPosition", Xmp(XmpTag.PHOTOSHOP_NS, "AuthorsPosition", XmpNodeType.Simple) },
            { "WebStatement", Xmp(XmpTag.XAP_RIGHTS_NS, "WebStatement", XmpNodeType.Simple) },
            { "UsageTerms", Xmp(XmpTag.XAP_RIGHTS_NS, "UsageTerms", XmpNodeType.Alt) },
            { "CopyrightStatus", Xmp(PlusNs, "CopyrightStatus", XmpNodeType.Simple) },
            { "CreatorWorkURL", Contact("CiUrlWork") },
            { "CreatorWorkEmail", Contact("CiEmailWork") },
            { "CreatorPhone", Contact("CiTelWork") },
            { "CreatorWorkTelephone", Contact("CiTelWork") },
            { "CreatorAddress", Contact("CiAdrExtadr") },
            { "CreatorCity", Contact("CiAdrCity") },
            { "CreatorRegion", Contact("CiAdrRegion") },
            { "CreatorPostalCode", Contact("CiAdrPcode") },
            { "CreatorCountry", Contact("CiAdrCtry") },
        };

        /// <summary>IFD0 entries never copied between files: those that describe the image data of a
        /// TIFF, and a TIFF's XMP and IPTC blocks (XMP is copied on its own).</summary>
        private static readonly HashSet<ushort> NotCopied = new HashSet<ushort>
        {
            0x0100, 0x0101, 0x0102, 0x0103, 0x0106, StripOffsetsTag, 0x0115, 0x0116, StripByteCountsTag, 0x011C,
            0x013D, 0x0140, 0x0142, 0x0143, 0x0144, 0x0145, 0x0152, 0x0153, 0x0201, 0x0202,
            XmpEntryTag, IptcEntryTag,
        };

        public static int Main(string[] args)
        {
            XmpTag.NamespacePrefixes[IptcCoreNs] = "Iptc4xmpCore";
            XmpTag.NamespacePrefixes[PlusNs] = "plus";
            if (args.Length == 0)
            {
                Console.Error.WriteLine("usage: exift.x [-all=] [-tagsFromFile SOURCE [-TAG ...]] [-TAG=VALUE ...] TARGET");
                return 1;
            }
            try
            {
                var target = (TagLib.Image.File)TagLib.File.Create(args[args.Length - 1]);
                TagLib.Image.File source = null;
                var copies = new List<string>();
                var writes = new List<KeyValuePair<string, string>>();
                bool clear = false;
                for (int i = 0; i < args.Length - 1; i++)
                {
                    string arg = args[i];
                    int eq = arg.IndexOf('=');
                    if (string.Equals(arg, "-tagsFromFile", StringComparison.OrdinalIgnoreCase) && i + 1 < args.Length - 1)
                        source = (TagLib.Image.File)TagLib.File.Create(args[++i]);
                    else if (arg == "-all=")
                        clear = true;
                    else if (eq > 1)
                        writes.Add(new KeyValuePair<string, string>(arg.Substring(1, eq - 1), arg.Substring(eq + 1)));
                    else if (arg != "-overwrite_original" && arg != "-n" && arg.StartsWith("-"))
                        copies.Add(arg.Substring(1));
                }
                // A TIFF's pixels hang on its IFD0: those entries stay through -all=, its old XMP
                // and IPTC go.
                var imageData = new List<IFDEntry>();
                if (target is TagLib.Tiff.File)
                {
                    KeepStrips(target);
                    foreach (IFDEntry entry in target.ImageTag.Exif.Structure.Directories[0].Values)
                        if (NotCopied.Contains(entry.Tag) && entry.Tag != XmpEntryTag && entry.Tag != IptcEntryTag)
                            imageData.Add(entry);
                }
                if (clear)
                    target.RemoveTags(TagTypes.AllTags);
                var exif = (IFDTag)target.GetTag(TagTypes.TiffIFD, true);
                foreach (IFDEntry entry in imageData)
                    exif.Structure.SetEntry(0, entry);
                var xmp = (XmpTag)target.GetTag(TagTypes.XMP, true);
                if (source != null)
                    CopyTags(source, exif, xmp, copies);
                foreach (KeyValuePair<string, string> write in writes)
                    Write(exif, xmp, write.Key, write.Value);
                target.Save();
                return 0;
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex.Message);
                return 1;
            }
        }

        /// <summary>The package writes a TIFF's strips into the saved file only when their offsets and
        /// byte counts were read as LONG; SHORT ones (libtiff writes them for small strips) are handed
        /// to it here the same way.</summary>
        private static void KeepStrips(TagLib.Image.File target)
        {
            IFDStructure structure = target.ImageTag.Exif.Structure;
            uint[] offsets = Values(structure.GetEntry(0, StripOffsetsTag));
            uint[] counts = Values(structure.GetEntry(0, StripByteCountsTag));
            if (offsets != null && counts != null)
                structure.SetEntry(0, new TagLib.IFD.Entries.StripOffsetsIFDEntry(StripOffsetsTag, offsets, counts, target));
        }

        private static uint[] Values(IFDEntry entry)
        {
            if (entry is TagLib.IFD.Entries.LongIFDEntry)
                return new[] { ((TagLib.IFD.Entries.LongIFDEntry)entry).Value };
            if (entry is TagLib.IFD.Entries.ShortIFDEntry)
                return new uint[] { ((TagLib.IFD.Entries.ShortIFDEntry)entry).Value };
            if (entry is TagLib.IFD.Entries.LongArrayIFDEntry)
                return ((TagLib.IFD.Entries.LongArrayIFDEntry)entry).Values;
            if (entry is TagLib.IFD.Entries.ShortArrayIFDEntry)
                return Array.ConvertAll(((TagLib.IFD.Entries.ShortArrayIFDEntry)entry).Values, value => (uint)value);
            return null;
        }

        /// <summary>Copies every EXIF and XMP tag of the source, or only the named tags.</summary>
        private static void CopyTags(TagLib.Image.File source, IFDTag exif, XmpTag xmp, List<string> names)
        {
            IFDTag sourceExif = source.ImageTag.Exif;
            XmpTag sourceXmp = source.ImageTag.Xmp;
            if (names.Count == 0)
            {
                if (sourceExif != null)
                {
                    foreach (IFDEntry entry in sourceExif.Structure.Directories[0].Values)
                        if (!NotCopied.Contains(entry.Tag))
                            exif.Structure.SetEntry(0, entry);
                }
                if (sourceXmp != null)
                    xmp.ReplaceFrom(sourceXmp);
                return;
            }
            foreach (string name in names)
            {
                Tag tag;
                if (!Tags.TryGetValue(name, out tag))
                {
                    Console.Error.WriteLine("skipped: " + name);
                    continue;
                }
                if (tag.Exif != 0)
                {
                    IFDEntry entry = sourceExif == null ? null : sourceExif.Structure.GetEntry(0, tag.Exif);
                    if (entry != null) exif.Structure.SetEntry(0, entry);
                }
                else if (sourceXmp == null)
                    continue;
                else if (tag.ContactField != null)
                {
                    XmpNode field = Child(ContactInfo(sourceXmp), IptcCoreNs, tag.ContactField);
                    if (field != null) SetNode(ContactInfo(xmp), field);
                }
                else if (tag.Type == XmpNodeType.Alt && sourceXmp.GetLangAltNode(tag.Ns, tag.Name) != null)
                    xmp.SetLangAltNode(tag.Ns, tag.Name, sourceXmp.GetLangAltNode(tag.Ns, tag.Name));
                else if (tag.Type == XmpNodeType.Seq && sourceXmp.GetCollectionNode(tag.Ns, tag.Name) != null)
                    xmp.SetCollectionNode(tag.Ns, tag.Name, sourceXmp.GetCollectionNode(tag.Ns, tag.Name), XmpNodeType.Seq);
                else if (tag.Type == XmpNodeType.Simple && sourceXmp.GetTextNode(tag.Ns, tag.Name) != null)
                    xmp.SetTextNode(tag.Ns, tag.Name, sourceXmp.GetTextNode(tag.Ns, tag.Name));
            }
        }

        /// <summary>Carries out one -TAG=VALUE.</summary>
        private static void Write(IFDTag exif, XmpTag xmp, string name, string value)
        {
            if (string.Equals(name, "geotag", StringComparison.OrdinalIgnoreCase))
            {
                exif.Structure.RemoveTag(0, GpsDirectoryTag);
                foreach (XmpNode node in xmp.NodeTree.Children.ToArray())
                    if (node.Namespace == XmpTag.EXIF_NS && node.Name.StartsWith("GPS"))
                        xmp.NodeTree.RemoveChild(node);
                return;
            }
            Tag tag;
            if (!Tags.TryGetValue(name, out tag))
                Console.Error.WriteLine("skipped: " + name);
            else if (tag.Exif == OrientationTag)
            {
                exif.Structure.SetEntry(0, new TagLib.IFD.Entries.ShortIFDEntry(OrientationTag, ushort.Parse(value)));
                if (xmp.GetTextNode(XmpTag.TIFF_NS, "Orientation") != null)
                    xmp.Orientation = (TagLib.Image.ImageOrientation)uint.Parse(value);
            }
            else if (tag.Exif != 0)
                exif.Structure.SetStringValue(0, tag.Exif, value);
            else if (tag.ContactField != null)
                SetNode(ContactInfo(xmp), new XmpNode(IptcCoreNs, tag.ContactField, value));
            else if (tag.Type == XmpNodeType.Alt)
                xmp.SetLangAltNode(tag.Ns, tag.Name, value);
            else if (tag.Type == XmpNodeType.Seq)
                xmp.SetCollectionNode(tag.Ns, tag.Name, new[] { value }, XmpNodeType.Seq);
            else
                xmp.SetTextNode(tag.Ns, tag.Name, value);
        }

        /// <summary>The XMP structure Iptc4xmpCore:CreatorContactInfo, added when it is missing. It is
        /// looked up among the properties themselves: the package's own index does not see a structure
        /// added here.</summary>
        private static XmpNode ContactInfo(XmpTag xmp)
        {
            XmpNode info = Child(xmp.NodeTree, IptcCoreNs, "CreatorContactInfo");
            if (info == null)
            {
                info = new XmpNode(IptcCoreNs, "CreatorContactInfo");
                xmp.NodeTree.AddChild(info);
            }
            return info;
        }

        private static XmpNode Child(XmpNode parent, string ns, string name)
        {
            return parent.Children.Find(child => child.Namespace == ns && child.Name == name);
        }

        /// <summary>Puts the node under the parent in place of a child of the same name.</summary>
        private static void SetNode(XmpNode parent, XmpNode node)
        {
            XmpNode old = Child(parent, node.Namespace, node.Name);
            if (old != null) parent.RemoveChild(old);
            parent.AddChild(node);
        }
    }
}
