/*
 * Keeps a per-device list of probes in an XML file whose root holds Probe elements carrying
 * ProbeName, ProbeID and PIN attributes, and reads or writes the PIN and ID of a probe by name or
 * ID. open loads the file and strips malformed entries. It falls back to writing a fresh empty
 * document when the file is missing or cannot be processed. Most public getters and setIDForName
 * reload the file through open before querying, so unsaved in-memory edits are dropped.
 * setPinForName edits the loaded document and saves it. Lookups query direct children of the root
 * and treat duplicate matches as absent, deleting them.
 */
using System;
using System.IO;
using System.Xml;


class CDeviceInformationsFile_DotNet
{
    /// <summary>
    /// Path of the loaded or created file; non-null is what isValid reports, so every lookup
    /// depends on open or CreateEmptyDoc having succeeded.
    /// </summary>
    private string _sFullPath;
    private System.Xml.XmlDocument _Doc;

    public CDeviceInformationsFile_DotNet()
    {
        _Doc = new System.Xml.XmlDocument();
    }

    /// <summary>
    /// Empties the document, then appends a root element.
    /// </summary>
    private bool initEmptyDoc()
    {
        if(null == _Doc) return false;
        
        _Doc.RemoveAll();
        _Doc.AppendChild( _Doc.CreateElement( s_DocRootName));

        return true;
    }
    
    private static String s_DocRootName = "ProbeInformations";
    
    private static String s_ProbeNodeName = "Probe";
    private static String s_ProbeNameAttName = "ProbeName";
    private static String s_ProbeIDAttName = "ProbeID";
    
    private static String s_PINAttName = "PIN";
    
    
    /// <summary>
    /// Quotes a value for an XPath expression, since XPath 1.0 string literals have no escape
    /// character. "O'Brien" has a single quote but no double quote, so it is wrapped as "O'Brien".
    /// a'b"c has both, so it becomes concat('a',"'",'b"c').
    /// </summary>
    private static string toXPathLiteral(string value)
    {
        if(value.IndexOf('\'') < 0) return "'" + value + "'";
        if(value.IndexOf('"') < 0) return "\"" + value + "\"";

        return "concat('" + value.Replace("'", "',\"'\",'") + "')";
    }
    
    private System.Xml.XmlNode getExistingProbeNodeByID(string probeID)
    {
        if(!isValid()) return null;
        // An empty ID yields no match here rather than a query for ProbeID=''.
        if(0 == probeID.Length) return null;
        
        System.String s;
        
        s = CDeviceInformationsFile_DotNet.s_ProbeNodeName;
        s += "[@";
        s += CDeviceInformationsFile_DotNet.s_ProbeIDAttName;
        s += "=";
        s += toXPathLiteral(probeID);
        s += "]";
        
        return getExistingProbeByXPath(s, true);
    }

    private System.Xml.XmlNode getExistingProbeNodeByName(string probeName)
    {
        if(!isValid()) return null;
        
        if(0 == probeName.Length) return null;
        
        System.String s;
        
        s =  s_ProbeNodeName;
        s +=  "[@";
        s +=  s_ProbeNameAttName;
        s +=  "=";
        s +=  toXPathLiteral(probeName);
        s +=  "]";
        
        return getExistingProbeByXPath(s, true);
    }
    
    /// <summary>
    /// Evaluates the path against the root element, so only direct Probe children match. Exactly
    /// one match is returned. If there are several and cleanDuplicates is set, every match is
    /// removed from the document, not just the extras, and null is returned. For example, two Probe
    /// elements named "X" both vanish, so a later create makes a single new one. The removal is
    /// saved only when a caller later saves.
    /// </summary>
    private System.Xml.XmlNode getExistingProbeByXPath(string xPath, bool cleanDuplicates)
    {
        XmlNodeList foundNodes = _Doc.DocumentElement.SelectNodes( xPath);
        int nodeCount = foundNodes.Count;
       if(1 == nodeCount) return foundNodes.Item(0);

       if(1 < nodeCount && cleanDuplicates)
       {
        int n = 0;
        if(0 < nodeCount)
        {
            do
            {
                XmlNode curNode = foundNodes.Item(n);
                curNode.ParentNode.RemoveChild(curNode);                
                ++n;
            }while (n < nodeCount);
        }

        return null;
       }
       
       return null;
    }
    private System.Xml.XmlNode createProbeNodeByName(string probeName)
    {
        if(!isValid()) return null;

        // Reuses an existing probe of that name so repeated calls do not add duplicates.
        XmlNode probeNode = getExistingProbeNodeByName(probeName);
				if(null != probeNode) return probeNode;

				probeNode = _Doc.DocumentElement.AppendChild( _Doc.CreateElement( s_ProbeNodeName));
				if(null == probeNode) return null;

				XmlAttribute probeAttribute = probeNode.Attributes.Append( _Doc.CreateAttribute( s_ProbeNameAttName));
				if(null == probeAttribute) return null;
				probeAttribute.Value = probeName;

        return probeNode;
    }


    private System.Xml.XmlNode getExistingPinAttributeForName(string probeName)
    {
        if(!isValid()) return null;

        XmlNode probeNode = getExistingProbeNodeByName(probeName);
		if(null == probeNode) return null;
 
        // Returns the PIN attribute node itself so callers can assign its Value in place.
        return probeNode.SelectSingleNode( "@" + s_PINAttName);
    }

    private System.Xml.XmlNode getExistingPinAttributeForID(string probeID)
    {
        if(!isValid()) return null;

        XmlNode probeNode = getExistingProbeNodeByID(probeID);
		if(null == probeNode) return null;
 
        return probeNode.SelectSingleNode( "@" + s_PINAttName);
    }


    /// <summary>
    /// Only reached from setPinForName after the node has been ensured. It appends a new PIN
    /// attribute, which callers use only when none exists yet.
    /// </summary>
    private System.Xml.XmlNode createPinAttributeForName(string probeName)
    {
        XmlNode probeNode = getExistingProbeNodeByName(probeName);
		if(null == probeNode)
        {
            probeNode = createProbeNodeByName(probeName);
            if(null == probeNode) return null;
        }

        probeNode = probeNode.Attributes.Append( _Doc.CreateAttribute( s_PINAttName));
 
        return probeNode;
    }
    

    public void CreateEmptyDoc(String sFullPath)
    {
        initEmptyDoc();
        try
        {
            _Doc.Save( sFullPath);
            _sFullPath = sFullPath;
        }
        catch(Exception ){}
    }

    /// <summary>
    /// True once a path has been recorded by a successful load or save; it says nothing about the
    /// document content.
    /// </summary>
    public bool isValid()
    {
        return (null != _sFullPath);
    }
        
    public bool open(String sFullPath)
    {
        // Cleared first so a failed reopen leaves the object invalid unless CreateEmptyDoc
        // succeeds.
        _sFullPath = null;
        
        if(System.IO.File.Exists(sFullPath))
        {
            try
            {
                _Doc.Load( sFullPath);
                _sFullPath = sFullPath;
                
                
                //Delete illegal probe entries
                XmlNodeList probeNodes = _Doc.DocumentElement.SelectNodes( s_ProbeNodeName);

                int nodeCount = probeNodes.Count;

                System.String sProbeName;

                // Drops probes whose name changes under ToUpper. "abc1" is removed, while "ABC1"
                // and names without letters stay. A probe with no ProbeName attribute makes
                // nameAtt null, and the resulting exception sends control to the catch, which
                // replaces the file with an empty document.
                for(int nNode = 0; nNode < nodeCount; ++nNode)
                {
                    XmlNode curNode = probeNodes.Item(nNode);
                    XmlNode nameAtt = curNode.SelectSingleNode( "@" + s_ProbeNameAttName);

                    sProbeName = nameAtt.Value;
                    
                    if(sProbeName != sProbeName.ToUpper())
                    {
                        curNode.ParentNode.RemoveChild(curNode);
                    }
                }

                // In XPath, @a = '' is true only when the attribute exists and is empty. So this
                // selects probes that have all three attributes, with empty ID and PIN and a
                // non-empty name.
                XmlNodeList emptyProbeNodes = _Doc.DocumentElement.SelectNodes( s_ProbeNodeName + "[@" +
                                                                                s_ProbeIDAttName + 
                                                                                " = '' and @" + 
                                                                                s_ProbeNameAttName + 
                                                                                " != '' and @" +  
                                                                                s_PINAttName + 
                                                                                " ='']" );

                for(int nNode = 0; nNode < emptyProbeNodes.Count; ++nNode)
                {
                    XmlNode curNode = emptyProbeNodes.Item(nNode);
                    curNode.ParentNode.RemoveChild(curNode);
                }
                
                // Writes the cleaned document back so the removals persist on disk.
                save();
            }
            catch(Exception )
            {
                // Any exception while loading or cleaning discards the file content and writes an
                // empty document in its place.
                CreateEmptyDoc(sFullPath);
            }
        }
        else CreateEmptyDoc(sFullPath);
        
        return isValid();
    }

    public bool save()
    {
        if(!isValid()) return false;
        
        try
        {
            _Doc.Save( _sFullPath);
            return true;
        }
        catch(Exception ){}

        return false;
    }
    
    
    /// <summary>
    /// Works on the document already in memory without reloading. It creates the probe and PIN
    /// attribute as needed, then saves, returning false if the save fails.
    /// </summary>
    public bool setPinForName(String pin, String probeName)
    {
        if(!isValid()) return false;
        
        XmlNode pinAtt = getExistingPinAttributeForName( probeName);
        
        if(null == pinAtt)
        {
            // Ensures the probe exists so createPinAttributeForName finds it by name.
            if(null == getExistingProbeNodeByName( probeName))
            {
            createProbeNodeByName( probeName);
            }
            
            pinAtt = createPinAttributeForName( probeName);
            if(null == pinAtt) return false;
        }

        pinAtt.Value = pin;
        
        return save();
    }
    
    public String getPinForName(String probeName)
    {
        // Reloads from the current path, which reruns the cleanup; fails if no path has been set.
        if(!open( _sFullPath)) return null;
        
        XmlNode pinAtt = getExistingPinAttributeForName( probeName);
        
        if(null == pinAtt) return null;
        
        return pinAtt.Value;
    }

    public String getPinForID(String probeId)
    {
        if(!open( _sFullPath)) return null;
        
        XmlNode pinAtt = getExistingPinAttributeForID( probeId);
        
        if(null == pinAtt) return null;
        
        return pinAtt.Value;
    }
    

    /// <summary>
    /// Adds the probe if unknown and adds or overwrites its ProbeID, then persists. Success means
    /// the save succeeded.
    /// </summary>
    public bool setIDForName(String probeID, String probeName)
    {
        if(!open( _sFullPath)) return false;

        XmlNode probeNode = getExistingProbeNodeByName( probeName);
 
        //If necessary: create probe node
        if(null == probeNode)
        {
            probeNode = createProbeNodeByName( probeName);
            if(null == probeNode) return false;
        }

        {
	 	        XmlNode idAtt = probeNode.SelectSingleNode( "@" + s_ProbeIDAttName);

            if(null == idAtt)
            {
                idAtt = probeNode.Attributes.Append( _Doc.CreateAttribute( s_ProbeIDAttName));
                if(null == idAtt) return false;
            }
            
            idAtt.Value = probeID;
        }

        if(!save()) return false;

        return true;
    }
    
    /// <summary>
    /// Selects the ProbeID attributes of probes whose ID is non-empty. Array.Resize allocates when
    /// arrIds is null and truncates or extends otherwise, so the array ends with exactly one entry
    /// per found ID.
    /// </summary>
    public bool getKnownIDs(ref String [] arrIds)
    {
        if(!open( _sFullPath)) return false;

        System.String s = s_ProbeNodeName + "[@" + s_ProbeIDAttName + "!= '']/@" + s_ProbeIDAttName;
        
        int nodeCount;
        
        XmlNodeList IdNodes = _Doc.DocumentElement.SelectNodes( s);
        nodeCount = IdNodes.Count;

        Array.Resize( ref arrIds, nodeCount);

        int nCurID;
        
        String curId;
        if(0 < nodeCount)
        {
            for(nCurID = 0; nCurID < nodeCount; ++nCurID)
            {
                curId =  IdNodes.Item(nCurID).Value;

                arrIds[nCurID] = curId;
            }
        }

        return true;
    }

    /// <summary>
    /// Returns an empty string rather than null when the ID is unknown or the probe has no name.
    /// Unlike the PIN getters, it does not reload the file first.
    /// </summary>
    public String getProbeNameForID(String probeID)
    {
        String sName = "";

        XmlNode probeNode =  getExistingProbeNodeByID(probeID );
        if(null != probeNode)
        {
            String s = "@";
            s += s_ProbeNameAttName;
            
            XmlNode nameAtt = probeNode.SelectSingleNode( s);
            
            if(null != nameAtt)
            {
                sName = nameAtt.Value;
            }
        }

        return  sName;
    }

    public bool isKnownProbeByID(String probeID)
    {
        return null != getExistingProbeNodeByID( probeID);
    }
        
};
