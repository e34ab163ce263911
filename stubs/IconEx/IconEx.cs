// Stand-in for the icon reader of frmDm_SelectOpenApp (its source is not in the repository): the icon groups of a
// Windows program or library (RT_GROUP_ICON) and their images (RT_ICON), read from the file's resource directory, and
// the images of an .ico file. Each image comes back as an Icon of its own, with its size and colour depth.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Text;
using System.Windows.Forms;

namespace VeltaVia.vbAccelerator.Components.Win32
{
    /// <summary>One icon group of a file: its numeric id or its name.</summary>
    public class GroupIconResource
    {
        public bool IdIsNumeric { get; internal set; }
        public int Id { get; internal set; }
        public string Name { get; internal set; }
    }

    /// <summary>The icon groups in a program's or library's resources.</summary>
    public class GroupIconResources : IEnumerable<GroupIconResource>
    {
        private readonly List<GroupIconResource> groups = new List<GroupIconResource>();

        public GroupIconResources(string fileName)
        {
            foreach (PeResources.Entry e in PeResources.Read(File.ReadAllBytes(fileName), PeResources.GroupIcon))
                groups.Add(new GroupIconResource { IdIsNumeric = e.Name == null, Id = e.Id, Name = e.Name });
        }

        public int Count { get { return groups.Count; } }
        public IEnumerator<GroupIconResource> GetEnumerator() { return groups.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    /// <summary>One image of an icon.</summary>
    public class IconDeviceImage
    {
        public Size IconSize { get; internal set; }
        public ColorDepth ColorDepth { get; internal set; }
        public Icon Icon { get; internal set; }
    }

    /// <summary>The images of an icon: of an .ico file, of a program's first icon group, or of a named group.</summary>
    public class IconEx
    {
        public List<IconDeviceImage> Items { get; } = new List<IconDeviceImage>();

        public IconEx() { }

        public IconEx(string fileName)
        {
            byte[] file = File.ReadAllBytes(fileName);
            if (file.Length > 4 && BitConverter.ToUInt16(file, 0) == 0 && BitConverter.ToUInt16(file, 2) == 1)
            {
                int count = BitConverter.ToUInt16(file, 4);
                for (int i = 0; i < count; i++)
                {
                    int entry = 6 + 16 * i;
                    int size = BitConverter.ToInt32(file, entry + 8), offset = BitConverter.ToInt32(file, entry + 12);
                    byte[] image = new byte[size];
                    Array.Copy(file, offset, image, 0, size);
                    Add(file, entry, image);
                }
                return;
            }
            List<PeResources.Entry> groups = PeResources.Read(file, PeResources.GroupIcon);
            if (groups.Count > 0) Load(file, groups[0].Data);
        }

        public void FromLibrary(string fileName, int id) { FromLibrary(fileName, e => e.Name == null && e.Id == id); }

        public void FromLibrary(string fileName, string name) { FromLibrary(fileName, e => e.Name == name); }

        private void FromLibrary(string fileName, Predicate<PeResources.Entry> match)
        {
            byte[] file = File.ReadAllBytes(fileName);
            PeResources.Entry group = PeResources.Read(file, PeResources.GroupIcon).Find(match);
            if (group == null) throw new ArgumentException("No icon group " + fileName);
            Items.Clear();
            Load(file, group.Data);
        }

        /// <summary>A group's images: its directory entries (14 bytes each) name RT_ICON resources by id.</summary>
        private void Load(byte[] file, byte[] group)
        {
            List<PeResources.Entry> icons = PeResources.Read(file, PeResources.Icon);
            int count = BitConverter.ToUInt16(group, 4);
            for (int i = 0; i < count; i++)
            {
                int entry = 6 + 14 * i;
                int id = BitConverter.ToUInt16(group, entry + 12);
                PeResources.Entry image = icons.Find(e => e.Name == null && e.Id == id);
                if (image != null) Add(group, entry, image.Data);
            }
        }

        /// <summary>An image as an Icon of its own: a one-entry .ico of the directory entry's first 12 bytes.</summary>
        private void Add(byte[] directory, int entry, byte[] image)
        {
            byte[] ico = new byte[22 + image.Length];
            ico[2] = 1; ico[4] = 1;
            Array.Copy(directory, entry, ico, 6, 12);
            BitConverter.GetBytes(image.Length).CopyTo(ico, 14);
            BitConverter.GetBytes(22).CopyTo(ico, 18);
            image.CopyTo(ico, 22);
            int width = directory[entry] == 0 ? 256 : directory[entry], height = directory[entry + 1] == 0 ? 256 : directory[entry + 1];
            int bits = BitConverter.ToUInt16(directory, entry + 6);
            ColorDepth depth = bits >= 32 ? ColorDepth.Depth32Bit : bits >= 24 ? ColorDepth.Depth24Bit : bits >= 16 ? ColorDepth.Depth16Bit
                : bits >= 8 ? ColorDepth.Depth8Bit : ColorDepth.Depth4Bit;
            Items.Add(new IconDeviceImage { IconSize = new Size(width, height), ColorDepth = depth, Icon = new Icon(new MemoryStream(ico)) });
        }
    }

    /// <summary>The resources of one type in a PE file: each id or name with the data of its first language.</summary>
    internal static class PeResources
    {
        public const int Icon = 3, GroupIcon = 14;

        public class Entry
        {
            public int Id;
            public string Name;
            public byte[] Data;
        }

        public static List<Entry> Read(byte[] pe, int type)
        {
            List<Entry> found = new List<Entry>();
            if (pe.Length < 0x40 || pe[0] != 'M' || pe[1] != 'Z') return found;
            int header = BitConverter.ToInt32(pe, 0x3C);
            if (BitConverter.ToUInt32(pe, header) != 0x4550) return found;
            int sections = BitConverter.ToUInt16(pe, header + 6), optional = header + 24;
            int directories = optional + (BitConverter.ToUInt16(pe, optional) == 0x20B ? 112 : 96);
            int resourceRva = BitConverter.ToInt32(pe, directories + 16);
            int sectionTable = optional + BitConverter.ToUInt16(pe, header + 20);
            Func<int, int> offset = rva =>
            {
                for (int s = 0; s < sections; s++)
                {
                    int sec = sectionTable + 40 * s;
                    int va = BitConverter.ToInt32(pe, sec + 12), size = Math.Max(BitConverter.ToInt32(pe, sec + 8), BitConverter.ToInt32(pe, sec + 16));
                    if (rva >= va && rva < va + size) return rva - va + BitConverter.ToInt32(pe, sec + 20);
                }
                return -1;
            };
            int root = resourceRva == 0 ? -1 : offset(resourceRva);
            if (root < 0) return found;
            foreach (var t in Entries(pe, root, root))
            {
                if (t.Name != null || t.Id != type || !t.IsDirectory) continue;
                foreach (var r in Entries(pe, root, root + t.Target))
                {
                    if (!r.IsDirectory) continue;
                    foreach (var lang in Entries(pe, root, root + r.Target))
                    {
                        int dataEntry = root + lang.Target;
                        int at = offset(BitConverter.ToInt32(pe, dataEntry)), length = BitConverter.ToInt32(pe, dataEntry + 4);
                        if (at < 0) break;
                        byte[] data = new byte[length];
                        Array.Copy(pe, at, data, 0, length);
                        found.Add(new Entry { Id = r.Id, Name = r.Name, Data = data });
                        break;
                    }
                }
            }
            return found;
        }

        private struct DirEntry
        {
            public int Id, Target;
            public string Name;
            public bool IsDirectory;
        }

        private static IEnumerable<DirEntry> Entries(byte[] pe, int root, int directory)
        {
            int count = BitConverter.ToUInt16(pe, directory + 12) + BitConverter.ToUInt16(pe, directory + 14);
            for (int i = 0; i < count; i++)
            {
                int e = directory + 16 + 8 * i;
                uint name = BitConverter.ToUInt32(pe, e), target = BitConverter.ToUInt32(pe, e + 4);
                DirEntry d = new DirEntry { Target = (int)(target & 0x7FFFFFFF), IsDirectory = (target & 0x80000000) != 0 };
                if ((name & 0x80000000) != 0)
                {
                    int at = root + (int)(name & 0x7FFFFFFF);
                    d.Name = Encoding.Unicode.GetString(pe, at + 2, 2 * BitConverter.ToUInt16(pe, at));
                }
                else d.Id = (int)name;
                yield return d;
            }
        }
    }
}
