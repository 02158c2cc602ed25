using System;

public partial class CBTextDotNet
{
	/// <summary>
	/// Loads the dictionary rFileName of rDicoPath into the text library; rContext names the
	/// caller's text context.
	/// </summary>
	private unsafe void init(String rContext,String rDicoPath,String rFileName,String rPreDefaultText,String rPostDefaultText)
	{
		m_pBText=CTextBase.Create(rDicoPath,rFileName,rPreDefaultText,rPostDefaultText);
	}

	/// <summary>
	/// The dictionary's text for code, or defaultText between the pre- and post-default texts.
	/// </summary>
	public unsafe String getText(String code,String defaultText)
	{
		return m_pBText->getText(code,defaultText);
	}
}
