/*
 * Wraps an unmanaged CTextBase pointer, zeroing it before init receives the constructor's five
 * strings, and follows the standard dispose pattern.
 */
using System;

public partial class CBTextDotNet:IDisposable
{
	private unsafe CTextBase* m_pBText;

	public unsafe CBTextDotNet(String rContext,String rDicoPath,String rFileName,String rPreDefaultText,String rPostDefaultText)
	{
		m_pBText=(CTextBase*)0;

		init(rContext,rDicoPath,rFileName,rPreDefaultText,rPostDefaultText);

	}

	private void df()
	{
	}

	protected virtual void Dispose(Boolean disposing)
	{
	}

	public void Dispose()
	{
		Dispose( true );
		// Called after Dispose(true) so the garbage collector skips finalizing this object.
		GC.SuppressFinalize( this );
	}

}
