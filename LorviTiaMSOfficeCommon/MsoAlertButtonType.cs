/*
 * Enumerations of Office-style constants for alert buttons, cancel and default choices and icons,
 * shape alignment, assistant animations, application language settings, and arrowhead length,
 * style and width. Some count implicitly from 0, some from an explicit start value, and the
 * animation values are each assigned explicitly.
 */
using Microsoft.VisualBasic;

namespace LorviTia.MSOffice.Common
{
    public enum MsoAlertButtonType
    {
        /// <summary>
        /// Counts from 0, so msoAlertButtonOK is 0 and msoAlertButtonYesAllNoCancel is 6.
        /// </summary>
        msoAlertButtonOK,
        msoAlertButtonOKCancel,
        msoAlertButtonAbortRetryIgnore,
        msoAlertButtonYesNoCancel,
        msoAlertButtonYesNo,
        msoAlertButtonRetryCancel,
        msoAlertButtonYesAllNoCancel
    }

    public enum MsoAlertCancelType
    {
        /// <summary>
        /// The default is -1 and the following members count on from it, so msoAlertCancelFirst is
        /// 0 and msoAlertCancelFifth is 4.
        /// </summary>
        msoAlertCancelDefault = -1,
        msoAlertCancelFirst,
        msoAlertCancelSecond,
        msoAlertCancelThird,
        msoAlertCancelFourth,
        msoAlertCancelFifth
    }

    public enum MsoAlertDefaultType
    {
        /// <summary>
        /// Counts from 0, giving first through fifth the same numbers 0 to 4 as the cancel members
        /// first through fifth.
        /// </summary>
        msoAlertDefaultFirst,
        msoAlertDefaultSecond,
        msoAlertDefaultThird,
        msoAlertDefaultFourth,
        msoAlertDefaultFifth
    }

    public enum MsoAlertIconType
    {
        msoAlertIconNoIcon,
        msoAlertIconCritical,
        msoAlertIconQuery,
        msoAlertIconWarning,
        msoAlertIconInfo
    }

    public enum MsoAlignCmd
    {
        msoAlignLefts,
        msoAlignCenters,
        msoAlignRights,
        msoAlignTops,
        msoAlignMiddles,
        msoAlignBottoms
    }

    public enum MsoAnimationType
    {
        /// <summary>
        /// Explicit values with gaps, such as 6 followed by 11 and 32 followed by 100, so each
        /// member keeps its own number.
        /// </summary>
        msoAnimationIdle = 1,
        msoAnimationGreeting = 2,
        msoAnimationGoodbye = 3,
        msoAnimationBeginSpeaking = 4,
        msoAnimationRestPose = 5,
        msoAnimationCharacterSuccessMajor = 6,
        msoAnimationGetAttentionMajor = 11,
        msoAnimationGetAttentionMinor = 12,
        msoAnimationSearching = 13,
        msoAnimationPrinting = 18,
        msoAnimationGestureRight = 19,
        msoAnimationWritingNotingSomething = 22,
        msoAnimationWorkingAtSomething = 23,
        msoAnimationThinking = 24,
        msoAnimationSendingMail = 25,
        msoAnimationListensToComputer = 26,
        msoAnimationDisappear = 31,
        msoAnimationAppear = 32,
        msoAnimationGetArtsy = 100,
        msoAnimationGetTechy = 101,
        msoAnimationGetWizardy = 102,
        msoAnimationCheckingSomething = 103,
        msoAnimationLookDown = 104,
        msoAnimationLookDownLeft = 105,
        msoAnimationLookDownRight = 106,
        msoAnimationLookLeft = 107,
        msoAnimationLookRight = 108,
        msoAnimationLookUp = 109,
        msoAnimationLookUpLeft = 110,
        msoAnimationLookUpRight = 111,
        msoAnimationSaving = 112,
        msoAnimationGestureDown = 113,
        msoAnimationGestureLeft = 114,
        msoAnimationGestureUp = 115,
        msoAnimationEmptyTrash = 116
    }

    public enum MsoAppLanguageID
    {
        /// <summary>
        /// Counts from 1 up to 5.
        /// </summary>
        msoLanguageIDInstall = 1,
        msoLanguageIDUI = 2,
        msoLanguageIDHelp = 3,
        msoLanguageIDExeMode = 4,
        msoLanguageIDUIPrevious = 5
    }

    public enum MsoArrowheadLength
    {
        /// <summary>
        /// The Mixed member is -2; the remaining members start at 1, so msoArrowheadLengthMedium is
        /// 2 and msoArrowheadLong is 3.
        /// </summary>
        msoArrowheadLengthMixed = -2,
        msoArrowheadShort = 1,
        msoArrowheadLengthMedium,
        msoArrowheadLong
    }

    public enum MsoArrowheadStyle
    {
        msoArrowheadStyleMixed = -2,
        /// <summary>
        /// Starts at 1, so msoArrowheadOval is 6.
        /// </summary>
        msoArrowheadNone = 1,
        msoArrowheadTriangle,
        msoArrowheadOpen,
        msoArrowheadStealth,
        msoArrowheadDiamond,
        msoArrowheadOval
    }

    public enum MsoArrowheadWidth
    {
        /// <summary>
        /// Same scheme as the length values: Mixed is -2, Narrow 1, Medium 2, Wide 3.
        /// </summary>
        msoArrowheadWidthMixed = -2,
        msoArrowheadNarrow = 1,
        msoArrowheadWidthMedium,
        msoArrowheadWide
    }
}
