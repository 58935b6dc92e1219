/*
 * Toggles bulleted or numbered list formatting on the paragraphs covered by the rich-edit
 * selection, in place of the built-in simple numbering toggle. Execute first sorts the selected
 * paragraphs into bulleted, numbered or without a list, and reads the list indices of the
 * paragraphs directly above and below the selection. From these it decides whether to remove the
 * list, join a neighbouring list of the requested type, or create a new one. It may also move the
 * run of paragraphs below the selection into another list so that numbering there merges or
 * restarts. The helpers read and change the document's NumberingLists, AbstractNumberingLists and
 * Paragraphs, all inside one BeginUpdate/EndUpdate pair.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using DevExpress;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Commands;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    public class TextEditorBulletedNumberingListCommand : ToggleSimpleNumberingListCommand
    {
        /// <summary>
        /// None is the type reported for a neighbour paragraph that has no list or does not exist;
        /// the factory shown here passes only Number or Bullet.
        /// </summary>
        public enum ListType { Number, Bullet, None };

        /// <summary>
        /// Left indent given to paragraphs that join a list when the wrapper supplies no indent
        /// value.
        /// </summary>
        private const int DefaultLineIndent = 150;

        private ListType m_listType;
        /// <summary>
        /// Optional; when it is null, GetListIndent falls back to DefaultLineIndent.
        /// </summary>
        private ITextEditControl m_wrapper;

        public TextEditorBulletedNumberingListCommand(IRichEditControl control, ListType listType,
            ITextEditControl wrapper = null) : base(control)
        {
            m_listType = listType;
            m_wrapper = wrapper;
        }

        public override void Execute()
        {
            DocumentRange range = this.Control.Document.Selection;
            // The first and last entries of this collection are treated as the edges of the block
            // being toggled.
            ReadOnlyParagraphCollection paragraphs = this.Control.Document.Paragraphs.Get(range);

            // Snapshot of every paragraph, used with IndexOf to find the selection's edges in
            // document order and to look at their neighbours.
            List<Paragraph> allParagraphs =
                this.Control.Document.Paragraphs.ToList();

            bool isBulleted = false;
            bool isNumbered = false;
            bool isNone = false;

            foreach (Paragraph paragraph in paragraphs)
            {
                // A ListIndex of -1 means no list; otherwise bullet or number is judged from the
                // list's first level alone, since this command only ever uses level 0.
                if (paragraph.ListIndex > -1)
                {
                    if (this.Control.Document.NumberingLists[
                        paragraph.ListIndex].Levels[0].NumberingFormat == NumberingFormat.Bullet)
                    {
                        isBulleted = true;
                    }
                    else
                    {
                        isNumbered = true;
                    }
                }
                else
                {
                    isNone = true;
                }

                // Once all three kinds have been seen, no further paragraph can change the
                // outcome.
                if (isBulleted && isNumbered && isNone)
                {
                    break;
                }
            }

            // -1 stands for no list; if it reaches ApplyListToParagraphs unchanged, the selected
            // paragraphs lose their list.
            int setListIndex = -1;
            int aboveParagraphIndex = allParagraphs.IndexOf(paragraphs[0]);
            // The neighbours' lists decide whether the selection joins an existing list instead of
            // starting a new one, and whether a list that surrounds the selection must be split.
            int aboveListIndex = GetAboveListIndex(allParagraphs, aboveParagraphIndex);
            ListType aboveType = GetListType(aboveListIndex);

            int underParagraphIndex = allParagraphs.IndexOf(paragraphs.Last());
            int underListIndex = GetUnderListIndex(allParagraphs, underParagraphIndex);
            ListType underType = GetListType(underListIndex);

            // The try/finally makes EndUpdate run on the early returns below as well as on
            // exceptions.
            this.Control.Document.BeginUpdate();

            try
            {
                // No selected paragraph is in a list: join the list above if it has the requested
                // type, otherwise the one below, otherwise create a new one.
                if (!isBulleted && !isNumbered)
                {
                    if (aboveListIndex > -1 && aboveType == m_listType)
                    {
                        setListIndex = aboveListIndex;
                    }

                    if (underListIndex > -1 && underType == m_listType && setListIndex == -1)
                    {
                        setListIndex = underListIndex;
                    }

                    if (setListIndex == -1)
                    {
                        setListIndex = CreateNumberingList(m_listType);
                    }
                    else if (aboveListIndex > -1 && underListIndex > -1 &&
                        GetListType(aboveListIndex) == GetListType(underListIndex))
                    {
                        // Both neighbours have the same type, so the run below is moved into the
                        // list above to form one continuous list; for example, with numbered list
                        // 2 above and numbered list 5 below, requesting Number puts the selection
                        // in list 2 and the following list-5 paragraphs also become list 2.
                        ApplyNewIndexBelow(underParagraphIndex, aboveListIndex, underListIndex);
                    }

                    ApplyListToParagraphs(paragraphs, setListIndex);

                    return;
                }

                // Every selected paragraph is in a list, and all of them have the requested type,
                // so the command acts as a toggle off.
                if (!isNone)
                {
                    if ((isBulleted && !isNumbered && m_listType == ListType.Bullet) ||
                        (!isBulleted && isNumbered && m_listType == ListType.Number))
                    {
                        // setListIndex is still -1 here, so this removes the list and resets the
                        // paragraphs to the default properties.
                        ApplyListToParagraphs(paragraphs, setListIndex);

                        // The selection sat inside one list, so the paragraphs after it get a new
                        // list of the same type and are no longer counted with the list above;
                        // numbering there restarts at 1.
                        if (aboveListIndex > -1 && aboveListIndex == underListIndex)
                        {
                            if (isBulleted)
                            {
                                setListIndex = CreateNumberingList(ListType.Bullet);
                            }
                            else
                            {
                                setListIndex = CreateNumberingList(ListType.Number);
                            }

                            ApplyNewIndexBelow(underParagraphIndex, setListIndex, underListIndex);
                        }

                        return;
                    }
                }

                // Mixed selections, selections that include paragraphs without a list, and a
                // change of type all reach this point. When the selection lies inside one list,
                // that list is split in three: the paragraphs below move to a new list of the old
                // type, and the selection gets its own new list.
                if (aboveListIndex > -1 && aboveListIndex == underListIndex)
                {
                    int setUnderListIndex = CreateNumberingList(GetListType(aboveListIndex));
                    ApplyNewIndexBelow(underParagraphIndex, setUnderListIndex, underListIndex);

                    setListIndex = CreateNumberingList(m_listType);
                }
                else
                {
                    // Otherwise the same neighbour rules apply as for a selection with no lists.
                    if (aboveListIndex > -1 && aboveType == m_listType)
                    {
                        setListIndex = aboveListIndex;
                    }

                    if (underListIndex > -1 && underType == m_listType && setListIndex == -1)
                    {
                        setListIndex = underListIndex;
                    }

                    if (setListIndex == -1)
                    {
                        setListIndex = CreateNumberingList(m_listType);
                    }
                    else if (aboveListIndex > -1 && underListIndex > -1 &&
                        GetListType(aboveListIndex) == GetListType(underListIndex))
                    {
                        ApplyNewIndexBelow(underParagraphIndex, aboveListIndex, underListIndex);
                    }
                }

                ApplyListToParagraphs(paragraphs, setListIndex);
            }
            finally
            {
                this.Control.Document.EndUpdate();
            }
        }

        /// <summary>
        /// Puts each paragraph at level 0 of listIndex and gives it the list indent. With -1 the
        /// list is removed and the paragraph's properties are replaced by the document defaults,
        /// which also clears that indent.
        /// </summary>
        private void ApplyListToParagraphs(ReadOnlyParagraphCollection pars, int listIndex)
        {
            foreach (Paragraph paragraph in pars)
            {
                paragraph.ListIndex = listIndex;
                paragraph.ListLevel = 0;

                if (listIndex >= 0)
                {
                    paragraph.LeftIndent = GetListIndent();
                }
                else
                {
                    ParagraphProperties paragraphProperties =
                        this.Control.Document.BeginUpdateParagraphs(paragraph.Range);
                    paragraphProperties.Assign(this.Control.Document.DefaultParagraphProperties);
                    this.Control.Document.EndUpdateParagraphs(paragraphProperties);
                }
            }
        }

        /// <summary>
        /// Maps a numbering-list index to Bullet or Number by its level-0 format; -1 maps to None.
        /// </summary>
        private ListType GetListType(int listIndex)
        {
            if (listIndex == -1)
            {
                return ListType.None;
            }
            else if (this.Control.Document.NumberingLists[listIndex].Levels[0].NumberingFormat == NumberingFormat.Bullet)
            {
                return ListType.Bullet;
            }

            return ListType.Number;
        }

        /// <summary>
        /// Returns the ListIndex of the paragraph right after lastRowIndex, or -1 when the
        /// selection ends on the document's last paragraph.
        /// </summary>
        private int GetUnderListIndex(List<Paragraph> allParagraphs, int lastRowIndex)
        {
            if (lastRowIndex < this.Control.Document.Paragraphs.Count - 1)
            {
                return allParagraphs[lastRowIndex + 1].ListIndex;
            }

            return -1;
        }

        /// <summary>
        /// Returns the ListIndex of the paragraph right before firstRowIndex, or -1 when the
        /// selection starts at the first paragraph.
        /// </summary>
        private int GetAboveListIndex(List<Paragraph> allParagraphs, int firstRowIndex)
        {
            if (firstRowIndex > 0)
            {
                return allParagraphs[firstRowIndex - 1].ListIndex;
            }

            return -1;
        }

        /// <summary>
        /// Walks forward from the paragraph after lastRowIndex and moves each paragraph still in
        /// currentListIndex to newListIndex. It stops at the first paragraph that is in another
        /// list or in none, so only the contiguous run is changed.
        /// </summary>
        private void ApplyNewIndexBelow(int lastRowIndex, int newListIndex, int currentListIndex)
        {
            for (int i = lastRowIndex + 1; i < this.Control.Document.Paragraphs.Count; i++)
            {
                if (this.Control.Document.Paragraphs[i].ListIndex != currentListIndex)
                {
                    break;
                }

                this.Control.Document.Paragraphs[i].ListIndex = newListIndex;
            }
        }

        /// <summary>
        /// Creates an abstract simple list with only level 0 configured, then a numbering-list
        /// instance that refers to it.
        /// </summary>
        private int CreateNumberingList(ListType listType)
        {
            AbstractNumberingList numberingList = this.Control.Document.AbstractNumberingLists.Add();
            numberingList.NumberingType = NumberingType.Simple;
            ListLevel outlineNumberedListLevel = numberingList.Levels[0];

            if (listType == ListType.Number)
            {
                outlineNumberedListLevel.NumberingFormat = NumberingFormat.Decimal;
                outlineNumberedListLevel.Start = 1;
                outlineNumberedListLevel.DisplayFormatString = "{0}.";
            }
            else if (listType == ListType.Bullet)
            {
                outlineNumberedListLevel.NumberingFormat = NumberingFormat.Bullet;
                outlineNumberedListLevel.DisplayFormatString = char.ConvertFromUtf32(183);
                outlineNumberedListLevel.CharacterProperties.FontName = "Symbol";
            }

            // Returns the index of the new numbering list, which is what callers
            // assign to paragraph ListIndex.
            return this.Control.Document.NumberingLists.Add(numberingList.Index).Index;
        }

        /// <summary>
        /// Returns the TextIndent of the wrapper's "li" style when the wrapper, that style and its
        /// value all exist, otherwise DefaultLineIndent.
        /// </summary>
        private int GetListIndent()
        {
            int? classIndent = this.m_wrapper?.GetStyleValue("li")?.TextIndent;

            if (classIndent == null)
            {
                return DefaultLineIndent;
            }

            return classIndent.GetValueOrDefault();
        }
    }
}
