/*
 * Reads the SMX format version from the namespace of an XML text's root element and compares
 * versions by value. SMXVersioning then accepts only a version equal to LatestVersion: it creates
 * an SMXModel for it or passes one through unchanged, and it throws NotSupportedException for
 * anything else.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Xml;
using Autodesk.SMX.Core.Schema;

namespace Autodesk.SMX.Core
{
    /// <summary>
    /// Version of the SMX format, read from the namespace of the root element: http://autodesk.smx.{Major}.{Minor}.com
    /// </summary>
    public class SMXVersion
    {
        public SMXVersion(int major, int minor)
        {
            Major = major;
            Minor = minor;
        }

        public int Major { get; private set; }

        public int Minor { get; private set; }

        public static SMXVersion LatestVersion
        {
            // Returns a new instance on each call, so callers must compare with == or Equals,
            // which compare Major and Minor rather than references.
            get { return new SMXVersion(0, 2); }
        }

        public static SMXVersion GetSmxVersion(TextReader reader)
        {
            // Disposing the XmlReader leaves the caller's TextReader open, but it is no longer at
            // its start.
            using (XmlReader xmlReader = XmlReader.Create(reader))
            {
                // Skips the declaration, comments and whitespace, so NamespaceURI is the root
                // element's namespace.
                xmlReader.MoveToContent();
                Match match = Regex.Match(xmlReader.NamespaceURI, @"^http://autodesk\.smx\.(\d+)\.(\d+)\.com$");
                if (!match.Success)
                    throw new InvalidOperationException("Not an SMX model: root namespace '" + xmlReader.NamespaceURI + "'");
                return new SMXVersion(int.Parse(match.Groups[1].Value), int.Parse(match.Groups[2].Value));
            }
        }

        public static bool operator ==(SMXVersion a, SMXVersion b)
        {
            if (ReferenceEquals(a, b)) return true;
            // Reached only when exactly one side is null, since two nulls already matched as the
            // same reference.
            if (ReferenceEquals(a, null) || ReferenceEquals(b, null)) return false;
            return a.Major == b.Major && a.Minor == b.Minor;
        }

        public static bool operator !=(SMXVersion a, SMXVersion b)
        {
            return !(a == b);
        }

        public override bool Equals(object obj)
        {
            return this == obj as SMXVersion;
        }

        public override int GetHashCode()
        {
            // Version 0.2 hashes to 2; versions that are equal under == always share a hash.
            return Major * 1000 + Minor;
        }

        public override string ToString()
        {
            return Major + "." + Minor;
        }
    }

    /// <summary>
    /// Root objects of the SMX versions this library reads and writes; only the latest version is known.
    /// </summary>
    public static class SMXVersioning
    {
        public static object CreateSmxObjectForVersion(SMXVersion version)
        {
            // A null version fails this comparison and reaches the throw.
            if (version == SMXVersion.LatestVersion)
                return new SMXModel();
            throw new NotSupportedException("SMX version " + version + " is not supported");
        }

        public static object SmxConvertToVersion(object smx, SMXVersion version)
        {
            // The same instance is returned, not a copy.
            if (version == SMXVersion.LatestVersion && smx is SMXModel)
                return smx;
            throw new NotSupportedException("SMX version " + version + " is not supported");
        }
    }
}
