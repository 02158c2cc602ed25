// Stand-in for the host's native text library (CTextBase), which can't be had. CBTextDotNet reaches
// it through a pointer, as it does the native one. It loads a dictionary file of one "code=text"
// entry a line and answers a code's text; a code it lacks gives the default text between the
// pre- and post-default texts.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

public unsafe struct CTextBase
{
    private IntPtr m_hTexts;
    private IntPtr m_hPreDefaultText;
    private IntPtr m_hPostDefaultText;

    public static CTextBase* Create(String rDicoPath, String rFileName, String rPreDefaultText, String rPostDefaultText)
    {
        Dictionary<String, String> texts = new Dictionary<String, String>();
        foreach (String line in File.ReadAllLines(Path.Combine(rDicoPath, rFileName)))
        {
            int iSeparator = line.IndexOf('=');
            if (0 < iSeparator) texts[line.Substring(0, iSeparator).Trim()] = line.Substring(iSeparator + 1);
        }

        CTextBase* pText = (CTextBase*)Marshal.AllocHGlobal(sizeof(CTextBase));
        pText->m_hTexts = GCHandle.ToIntPtr(GCHandle.Alloc(texts));
        pText->m_hPreDefaultText = GCHandle.ToIntPtr(GCHandle.Alloc(rPreDefaultText));
        pText->m_hPostDefaultText = GCHandle.ToIntPtr(GCHandle.Alloc(rPostDefaultText));
        return pText;
    }

    public String getText(String code, String defaultText)
    {
        String text;
        if (((Dictionary<String, String>)GCHandle.FromIntPtr(m_hTexts).Target).TryGetValue(code, out text)) return text;
        return (String)GCHandle.FromIntPtr(m_hPreDefaultText).Target + defaultText + (String)GCHandle.FromIntPtr(m_hPostDefaultText).Target;
    }
}
