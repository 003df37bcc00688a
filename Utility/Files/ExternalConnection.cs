/*
 * Stores a link to an external file or directory as an absolute path plus, where the source
 * directory allows, a path relative to it, and reads and writes that link as XML.
 * SetConnectedPathname fills both paths from one fully qualified path. TryGetExistingPathname
 * resolves the relative path first, then the absolute one, testing existence by TargetType.
 * SaveXML writes a Connection element with a Source child and can rewrite the stored paths from
 * whichever one currently resolves; LoadXML reads the same layout back. Type and target names that
 * are not recognized parse to FileSystem and File.
 */
using System.Xml.Linq;

using Utility.Extensions;

namespace Utility.Files;

public class ExternalConnection
{
    /// <summary>
    /// Set only by the constructor; null or empty turns off relative paths for the object's whole
    /// life.
    /// </summary>
    private string _pathRelativeSourceDirectory;
    public string PathRelativeSourceDirectory => _pathRelativeSourceDirectory;
    public bool SupportsRelativePaths
    {
        get
        {
            if ( string.IsNullOrEmpty( _pathRelativeSourceDirectory ) )
                return false;

            // Relative paths are refused when the absolute path sits on another root, e.g.
            // AbsolutePath "D:\data\a.csv" with source "C:\proj" gives roots "D:\" and "C:\", and
            // no relative path links two drives.
            if ( Path.IsPathRooted( AbsolutePath ) && Path.GetPathRoot( AbsolutePath ) != Path.GetPathRoot(PathRelativeSourceDirectory) )
                return false;

            return true;
        }
    }    
    public string RelativePath { get; private set; }
    public string AbsolutePath { get; private set; }
    public ExternalConnectionTarget TargetType { get; private set; }
    public string Name { get; set; }
    public string Description { get; set; }
    public ExternalConnectionType ConnectionType { get; set; }

    /// <summary>
    /// Serialize writes "FileSystem", which reaches FileSystem here either by a match or by the
    /// final fallback, so a save and load keeps the type.
    /// </summary>
    public static ExternalConnectionType ParseConnectionType(string name)
    {
        if ( name.RoughlyEquals( "File" ) )
            return ExternalConnectionType.FileSystem;
        if ( name.RoughlyEquals( "EnvVar" ) ||
            name.RoughlyEquals( "EnvironmentVariable" ) )
            return ExternalConnectionType.EnvironmentVariable;
        if ( name.RoughlyEquals( "S3" ) )
            return ExternalConnectionType.S3;
        return ExternalConnectionType.FileSystem;
    }

    /// <summary>
    /// Empty or unknown text falls back to File, matching the constructor's default target.
    /// </summary>
    public static ExternalConnectionTarget ParseConnectionTarget(string name)
    {
        if ( name.RoughlyEquals( "File" ) )
            return ExternalConnectionTarget.File;
        if ( name.RoughlyEquals( "Directory" ) )
            return ExternalConnectionTarget.Directory;
        return ExternalConnectionTarget.File;
    }

    /// <summary>
    /// Any enum value not listed is written as "FileSystem".
    /// </summary>
    public static string Serialize(ExternalConnectionType connType)
    {
        if ( connType == ExternalConnectionType.FileSystem )
            return "FileSystem";
        if ( connType == ExternalConnectionType.EnvironmentVariable )
            return "EnvironmentVariable";
        if ( connType == ExternalConnectionType.S3)
            return "S3";
        
        return "FileSystem";
    }

    public static string Serialize(ExternalConnectionTarget connTarget)
    {
        if ( connTarget == ExternalConnectionTarget.File )
            return "File";
        if ( connTarget == ExternalConnectionTarget.Directory )
            return "Directory";
        return "File";
    }

    /// <summary>
    /// Prefers the relative path: if it resolves to a readable file, absPath is replaced. Otherwise
    /// a readable absPath recomputes relPath, blanked when MakeRelative fails. When neither is
    /// readable both refs stay unchanged and false is returned.
    /// </summary>
    public static bool TryReconcile( ref string absPath, ref string relPath, string rootRelativeDir )
    {
        string absFromRelative = FileHelpers.MakeAbsolute( rootRelativeDir, relPath );
        if ( FileHelpers.CanReadFile( absFromRelative ) )
        {
            absPath = absFromRelative;
            return true;
        }

        if ( FileHelpers.CanReadFile( absPath ) )
        {
            relPath = FileHelpers.MakeRelative( rootRelativeDir, absPath, out bool worked );
            if ( !worked )
                relPath = "";
            return true;
        }

        return false;
    }

    public string ConnectionSubTypeName { get; set; }

    /// <summary>
    /// Read by SaveXML; when false, stored paths are written as they are.
    /// </summary>
    public bool AutoCorrectPathnamesOnSave { get; set; } = true;
    public ExternalConnection(string pathRelativeDirectory)
    {
        _pathRelativeSourceDirectory = pathRelativeDirectory;

        ConnectionType = ExternalConnectionType.FileSystem;
        TargetType = ExternalConnectionTarget.File;
    }

    public static ExternalConnection CreateFileConnection( string name, string connectingFilename, string pathRelativeDirectory )
    {
        ExternalConnection c = new ExternalConnection( pathRelativeDirectory );
        c.TargetType = ExternalConnectionTarget.File;
        c.ConnectionType = ExternalConnectionType.FileSystem;
        c.Name = name;
        c.SetConnectedPathname( connectingFilename );
        return c;
    }

    public static ExternalConnection CreateAbsoluteFileConnection( string name, string connectingFilename )
    {
        // The empty source directory makes SupportsRelativePaths false, so only AbsolutePath is
        // kept.
        ExternalConnection c = new ExternalConnection( "" );
        c.TargetType = ExternalConnectionTarget.File;
        c.ConnectionType = ExternalConnectionType.FileSystem;
        c.Name = name;
        c.SetConnectedPathname( connectingFilename );
        return c;
    }

    public void SetConnectedPathname( string pathname )
    {
        // Relative input is rejected because the absolute path must stand on its own.
        if ( !Path.IsPathFullyQualified( pathname ) )
            throw new ArgumentException( pathname.InDoubleQuotes() + " is not a fully-qualified path." );

        // RelativePath is always reset, to "" when relative paths are unsupported or MakeRelative
        // reports failure, so no stale value survives.
        if ( SupportsRelativePaths )
        {
            string pathRelative = FileHelpers.MakeRelative( _pathRelativeSourceDirectory, pathname, out bool worked );
            if ( worked )
                RelativePath = pathRelative;
            else
                RelativePath = "";
        }
        else
            RelativePath = "";

        AbsolutePath = pathname;
    }

    /// <summary>
    /// Tries the relative path resolved against the source directory, then the absolute path. On
    /// failure pathname still carries the last candidate: the resolved relative path if one was
    /// tried, else AbsolutePath, so callers can report what was missing.
    /// </summary>
    public bool TryGetExistingPathname( out string pathname )
    {
        pathname = "";
        bool hasRelativeDataToTry = !string.IsNullOrEmpty(RelativePath) && SupportsRelativePaths;
        bool hasAbsoluteDataToTry = !string.IsNullOrEmpty(AbsolutePath);

        // Other connection types throw NotSupportedException, so callers must check ConnectionType
        // first, as SaveXML does.
        if ( ConnectionType == ExternalConnectionType.FileSystem )
        {
            if ( !hasRelativeDataToTry && !hasAbsoluteDataToTry )
            {
                pathname = "";
                return false;
            }

            if ( hasRelativeDataToTry )
            {
                pathname = FileHelpers.MakeAbsolute( _pathRelativeSourceDirectory,
                    RelativePath );
                if ( FSExistsAs( pathname ) )
                    return true;
            }
            if ( hasAbsoluteDataToTry )
            {
                if ( FSExistsAs( AbsolutePath ) )
                {
                    pathname = AbsolutePath;
                    return true;
                }
                // Only reached when the absolute path does not exist; without relative data, hand
                // back the absolute path as the best guess.
                if ( !hasRelativeDataToTry )
                {
                    pathname = AbsolutePath;
                    return false;
                }
            }
            return false;
        }
        throw new NotSupportedException();
    }

    private bool FSExistsAs( string path )
    {
        // A File target counts only if it can be read; a Directory target only needs to exist.
        if ( TargetType == ExternalConnectionTarget.File )
            return FileHelpers.CanReadFile( path );
        else if ( TargetType == ExternalConnectionTarget.Directory )
            return Directory.Exists( path );
        throw new NotSupportedException();
    }

    public XElement SaveXML()
    {
        // The element layout here must match what LoadXML reads: Name attribute on the root,
        // Source child with Target, Type and optional SubType attributes and
        // RelativePath/AbsolutePath children, then an optional Description.
        XElement rootX = new XElement( XmlElementName );
        rootX.SetAttributeValue( Keys.NameAttr, Name );

        XElement sourceX = new XElement( Keys.SourceTag );
        rootX.Add( sourceX );
            sourceX.SetAttributeValue( Keys.SourceTargetAttr, Serialize( TargetType ) );
            sourceX.SetAttributeValue( Keys.SourceTypeAttr, Serialize( ConnectionType ));
            if ( !string.IsNullOrEmpty( ConnectionSubTypeName ) )
            sourceX.SetAttributeValue( Keys.SourceSubTypeAttr, ConnectionSubTypeName );

            // Writes the paths as stored, each only when non-empty, and the relative one only when
            // supported.
            void WriteBaseSourceData()
            {
                if ( SupportsRelativePaths && !string.IsNullOrEmpty( RelativePath ) )
                {
                    XElement relPathX = new XElement( Keys.RelPathTag );
                    sourceX.Add( relPathX );
                    relPathX.Value = RelativePath;
                }

                if ( !string.IsNullOrEmpty( AbsolutePath ) )
                {

                    XElement absPathX = new XElement( Keys.AbsPathTag );
                    sourceX.Add( absPathX );
                    absPathX.Value = AbsolutePath;
                }
            }

            // Update pathnames if can.
            if ( AutoCorrectPathnamesOnSave && ConnectionType == ExternalConnectionType.FileSystem )
            {
                // When a path resolves, both paths are rebuilt from it, so a file found through
                // its relative path gets a corrected absolute path in the output.
                if ( TryGetExistingPathname( out string foundPath ) )
                {
                    if ( SupportsRelativePaths )
                    {
                        XElement relPathX = new XElement( Keys.RelPathTag );
                        sourceX.Add( relPathX );
                        // The relative path is recomputed from the found location instead of
                        // copying RelativePath.
                        relPathX.Value = FileHelpers.MakeRelative( _pathRelativeSourceDirectory, foundPath  );
                    }
                    XElement absPathX = new XElement( Keys.AbsPathTag );
                    sourceX.Add( absPathX );
                    absPathX.Value = foundPath;

                }
                else
                {
                    // Couldn't find an existing path, so just write both possible values.
                    WriteBaseSourceData();
                }
                
            }
            else
            {
                // Non-FileSystem types or disabled correction write stored values and never call
                // TryGetExistingPathname, which would throw for them.
                WriteBaseSourceData();
            }

        if ( !string.IsNullOrEmpty( Description ) )
        {
            XElement descX = new XElement( Keys.DescTag );
            rootX.Add( descX );
            descX.Value = this.Description;
        }

        return rootX;
    }

    public void LoadXML( XElement rootX )
    {
        // Searches all descendants, not only direct children, and takes the first name that
        // RoughlyEquals the key.
        XElement GetChild( XElement x, string key )
            => x.Descendants().FirstOrDefault( n => n.Name.ToString().RoughlyEquals( key ) );

        // Missing attributes and elements load as "" rather than null, so later IsNullOrEmpty
        // checks treat them alike.
        Name = rootX.Attribute( Keys.NameAttr )?.Value ?? "";

        XElement? sourceX = GetChild( rootX, Keys.SourceTag );
        if ( sourceX != null )
        {
            TargetType = ParseConnectionTarget( sourceX.Attribute( Keys.SourceTargetAttr )?.Value ?? "" );
            ConnectionType = ParseConnectionType( sourceX.Attribute( Keys.SourceTypeAttr )?.Value ?? "" );
            ConnectionSubTypeName = sourceX.Attribute( Keys.SourceSubTypeAttr )?.Value ?? "";
            // Paths are assigned without checks; SupportsRelativePaths still decides later whether
            // RelativePath is used.
            RelativePath = GetChild( sourceX, Keys.RelPathTag )?.Value ?? "";
            AbsolutePath = GetChild( sourceX, Keys.AbsPathTag )?.Value ?? "";
        }

        Description = GetChild( rootX, Keys.DescTag )?.Value ?? "";
    }


    /// <summary>
    /// Root element name written by SaveXML; LoadXML takes the element it is given without checking
    /// this name.
    /// </summary>
    public static readonly string XmlElementName = "Connection";

    /// <summary>
    /// Names shared by SaveXML and LoadXML; changing one changes both the written and the accepted
    /// format.
    /// </summary>
    static class Keys
    {
        public const string NameAttr = "Name";
        public const string SourceTag = "Source";
        public const string SourceTargetAttr = "Target";
        public const string SourceTypeAttr = "Type";
        public const string SourceSubTypeAttr = "SubType";
        public const string RelPathTag = "RelativePath";
        public const string AbsPathTag = "AbsolutePath";
        public const string DescTag = "Description";
    }
}
