/*
 * Mail body formats numbered from 1: plain text, HTML, RTF.
 */
using Microsoft.VisualBasic;

namespace LorviTia.MSOffice.Common
{
    public enum MailFormat
    {
        mfPlainText = 1,
        mfHTML,
        mfRTF
    }
}
