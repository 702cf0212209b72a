/*
 * Wraps one shared Office CommandBars collection to build, localize, search and remove temporary
 * bars and controls. Initialize must run first: it stores the collection and a Translator in
 * static fields that every other member reads, so all callers share one state and the single
 * instance it returns. Captions come from the translator keyed by each control's Tag. That lets
 * LocalizeBar, RefreshPopups and LocalizePopup re-read captions later by walking the controls. The
 * localizing loops call Marshal.ReleaseComObject on the collections and controls they fetch.
 */
using System;
using System.Runtime.InteropServices;
using TranslationFlag = Translator.TranslationFlag;

internal sealed class CommandBarManager : IDisposable
{
    /// <summary>
    /// Created once when the class loads; every Initialize call returns this same object.
    /// </summary>
    private static volatile CommandBarManager instance = new CommandBarManager();

    /// <summary>
    /// Set only by the first Initialize call with non-null bars, and later calls keep it. Most
    /// members return null or do nothing while it is null.
    /// </summary>
    private static Microsoft.Office.Core.CommandBars commandBars = null;

    private static Translator translator = null;

    private static bool disposed = false;

    public static CommandBarManager Initialize(Microsoft.Office.Core.CommandBars bars)
    {
        disposed = false;
        // Runs on every call, so each Initialize replaces the translator even when the stored bars
        // are kept.
        translator = Translator.GetInstance(TranslationFlag.dx);
        if (commandBars == null && bars != null)
        {
            commandBars = bars;
        }
        // Throws when no call so far has supplied a non-null collection.
        if (commandBars == null)
        {
            throw new NullReferenceException();
        }
        return instance;
    }

    public void Dispose()
    {
        Dispose(disposing: true);
        GC.SuppressFinalize(this);
    }

    /// <summary>
    /// Only sets the shared flag and releases no COM objects; Initialize clears the flag again.
    /// </summary>
    private void Dispose(bool disposing)
    {
        disposed = true;
    }

    public Microsoft.Office.Core.CommandBarControl AddControl(Microsoft.Office.Core.CommandBar bar, string tag, Microsoft.Office.Core.MsoControlType type, object before)
    {
        if (commandBars == null)
        {
            return null;
        }
        // Type.Missing leaves Id and Parameter unset, before sets the insertion position, and the
        // final true makes the control temporary, so Office drops it when the host closes.
        Microsoft.Office.Core.CommandBarControl commandBarControl = bar.Controls.Add(type, Type.Missing, Type.Missing, before, true);
        commandBarControl.Tag = tag;
        // If the translator throws for this tag, the raw tag becomes the caption instead.
        try
        {
            commandBarControl.Caption = translator.GetCaption(tag, string.Empty);
        }
        catch (Exception)
        {
            commandBarControl.Caption = tag;
        }
        return commandBarControl;
    }

    public Microsoft.Office.Core.CommandBarControl AddPopupControl(Microsoft.Office.Core.CommandBarPopup popup, string tag, Microsoft.Office.Core.MsoControlType type)
    {
        // Only the shared collection is checked; a null popup fails on the next line, and unlike
        // AddControl a translator exception propagates.
        if (commandBars == null)
        {
            return null;
        }
        Microsoft.Office.Core.CommandBarControl commandBarControl = popup.CommandBar.Controls.Add(type, Type.Missing, Type.Missing, Type.Missing, true);
        commandBarControl.Tag = tag;
        commandBarControl.Caption = translator.GetCaption(tag, string.Empty);
        return commandBarControl;
    }

    public Microsoft.Office.Core.CommandBarButton AddPopupButton(Microsoft.Office.Core.CommandBarPopup popup, string tag, int faceId)
    {
        // This method checks the popup rather than the shared collection.
        if (popup == null)
        {
            return null;
        }
        // Returns null when the added control is not a CommandBarButton.
        if (!(popup.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, Type.Missing, Type.Missing, Type.Missing, true) is Microsoft.Office.Core.CommandBarButton commandBarButton))
        {
            return null;
        }
        commandBarButton.Tag = tag;
        commandBarButton.Caption = translator.GetCaption(tag, string.Empty);
        // Selects one of Office's built-in button images by number.
        commandBarButton.FaceId = faceId;
        return commandBarButton;
    }

    public Microsoft.Office.Core.CommandBar CreateBar(string name)
    {
        if (commandBars == null)
        {
            return null;
        }
        // Temporary bar with the default position and type.
        return commandBars.Add(name, Type.Missing, Type.Missing, true);
    }

    public Microsoft.Office.Core.CommandBar CreateDockedBar(string name, Microsoft.Office.Core.MsoBarPosition position)
    {
        if (commandBars == null)
        {
            return null;
        }
        Microsoft.Office.Core.CommandBar commandBar = commandBars.Add(name, position, false, true);
        commandBar.Visible = true;
        // Shown at once and locked so the user cannot customize it.
        commandBar.Protection = Microsoft.Office.Core.MsoBarProtection.msoBarNoCustomize;
        return commandBar;
    }

    public Microsoft.Office.Core.CommandBar CreatePositionedBar(string name, bool menuBar, Microsoft.Office.Core.MsoBarPosition position)
    {
        if (commandBars == null)
        {
            return null;
        }
        // menuBar true asks for a menu bar instead of a toolbar.
        return commandBars.Add(name, position, menuBar, true);
    }

    public void DeleteBar(string name)
    {
        Microsoft.Office.Core.CommandBar commandBar = null;
        if (commandBars == null)
        {
            return;
        }
        // The lookup by name and the delete share one try, so a bar that cannot be found or
        // deleted is ignored silently.
        try
        {
            commandBar = commandBars[name];
            if (commandBar != null)
            {
                commandBar.Delete();
            }
        }
        catch
        {
        }
    }

    public void RemoveControlsAndBar(Microsoft.Office.Core.CommandBar bar, string caption, bool force)
    {
        // The caption argument is a translation key, and controls are matched on the translated
        // text they carry.
        caption = translator.GetCaption(caption, string.Empty);
        // Counts down from Count to 1 because Office collections are 1-based and deleting an item
        // shifts the indexes after it. Going backwards keeps the unvisited indexes valid.
        for (int i = bar.Controls.Count; i >= 1; i--)
        {
            Microsoft.Office.Core.CommandBarControl commandBarControl = bar.Controls[i];
            if (commandBarControl != null && commandBarControl.Caption == caption)
            {
                commandBarControl.Delete();
            }
        }
        // The bar itself is deleted whether or not any control matched.
        bar.Delete();
    }

    public void RemovePopups(Microsoft.Office.Core.CommandBar bar, string caption, bool deleteChildren)
    {
        Microsoft.Office.Core.CommandBarPopup commandBarPopup = null;
        string text = translator.GetCaption(caption, string.Empty);
        for (int i = bar.Controls.Count; i >= 1; i--)
        {
            if (!(bar.Controls[i] is Microsoft.Office.Core.CommandBarPopup))
            {
                continue;
            }
            // Matches on the translated caption, not on the Tag.
            if ((commandBarPopup = bar.Controls[i] as Microsoft.Office.Core.CommandBarPopup) != null && commandBarPopup.Caption == text)
            {
                // Children go last-first, for the same index-shifting reason, before the popup is
                // removed.
                if (deleteChildren)
                {
                    int count = commandBarPopup.Controls.Count;
                    while (count > 0)
                    {
                        commandBarPopup.Controls[count].Delete();
                        count--;
                    }
                }
                commandBarPopup.Delete();
            }
        }
    }

    public void RefreshPopups(Microsoft.Office.Core.CommandBar bar, string tag)
    {
        // Forward order is fine because nothing is deleted; Count is read again on each pass.
        for (int i = 1; i <= bar.Controls.Count; i++)
        {
            // The collection and control are fetched fresh each pass and released at its end.
            Microsoft.Office.Core.CommandBarControls controls = bar.Controls;
            Microsoft.Office.Core.CommandBarControl commandBarControl = controls[i];
            // Only popups whose Tag equals tag are refreshed. Nested popups go through
            // LocalizePopup, buttons take their caption from their own Tag, and other control
            // types keep their text.
            if (commandBarControl is Microsoft.Office.Core.CommandBarPopup commandBarPopup && commandBarPopup.Tag == tag)
            {
                Microsoft.Office.Core.CommandBarControls controls2 = commandBarPopup.Controls;
                int index = controls2.Count;
                while (index > 0)
                {
                    Microsoft.Office.Core.CommandBarControl commandBarControl2 = controls2[index];
                    switch (commandBarControl2.Type)
                    {
                        case Microsoft.Office.Core.MsoControlType.msoControlPopup:
                            LocalizePopup(commandBarControl2 as Microsoft.Office.Core.CommandBarPopup);
                            break;
                        case Microsoft.Office.Core.MsoControlType.msoControlButton:
                            {
                                Microsoft.Office.Core.CommandBarButton commandBarButton = commandBarControl2 as Microsoft.Office.Core.CommandBarButton;
                                commandBarButton.Caption = translator.GetCaption(commandBarButton.Tag, string.Empty);
                                break;
                            }
                    }
                    index--;
                }
                Marshal.ReleaseComObject(controls2);
                // The new caption is applied while the popup is hidden, and then it is shown
                // again.
                commandBarPopup.Visible = false;
                commandBarPopup.Caption = translator.GetCaption(commandBarPopup.Tag, string.Empty);
                commandBarPopup.Visible = true;
            }
            Marshal.ReleaseComObject(commandBarControl);
            Marshal.ReleaseComObject(controls);
        }
    }

    public void LocalizeBar(Microsoft.Office.Core.CommandBar bar)
    {
        for (int i = 1; i <= bar.Controls.Count; i++)
        {
            Microsoft.Office.Core.CommandBarControls controls = bar.Controls;
            Microsoft.Office.Core.CommandBarControl commandBarControl = controls[i];
            // Unlike RefreshPopups, this also handles combo boxes and dropdowns, and buttons get
            // tooltips.
            switch (commandBarControl.Type)
            {
                case Microsoft.Office.Core.MsoControlType.msoControlPopup:
                    LocalizePopup(commandBarControl as Microsoft.Office.Core.CommandBarPopup);
                    break;
                case Microsoft.Office.Core.MsoControlType.msoControlButton:
                    {
                        Microsoft.Office.Core.CommandBarButton commandBarButton = commandBarControl as Microsoft.Office.Core.CommandBarButton;
                        commandBarButton.Caption = translator.GetCaption(commandBarButton.Tag, string.Empty);
                        // The tooltip key is the button's tag plus a fixed suffix, so each button
                        // looks up two keys.
                        commandBarButton.TooltipText = translator.GetCaption(commandBarButton.Tag + StringTable.bir(523263194), string.Empty);
                        break;
                    }
                case Microsoft.Office.Core.MsoControlType.msoControlComboBox:
                    {
                        if (!(commandBarControl is Microsoft.Office.Core.CommandBarComboBox commandBarComboBox))
                        {
                            break;
                        }
                        // List items are 1-based, and item j is looked up under a fixed prefix
                        // followed by j. For a list of 3, that is prefix1, prefix2 and prefix3,
                        // with the current item text passed as the second argument.
                        for (int j = 1; j <= commandBarComboBox.ListCount; j++)
                        {
                            commandBarComboBox[j] = translator.GetCaption(StringTable.bir(523263181) + j, commandBarComboBox[j]);
                        }
                        break;
                    }
                case Microsoft.Office.Core.MsoControlType.msoControlDropdown:
                    {
                        if (!(commandBarControl is Microsoft.Office.Core.CommandBarComboBox commandBarComboBox2))
                        {
                            break;
                        }
                        // Dropdowns use their own prefix, so a combo box and a dropdown with the
                        // same item number read different keys.
                        for (int k = 1; k <= commandBarComboBox2.ListCount; k++)
                        {
                            commandBarComboBox2[k] = translator.GetCaption(StringTable.bir(523263221) + k, commandBarComboBox2[k]);
                        }
                        break;
                    }
            }
            Marshal.ReleaseComObject(commandBarControl);
            Marshal.ReleaseComObject(controls);
        }
    }

    /// <summary>
    /// Recursively re-captions a popup tree depth-first, last child first, then sets the popup's
    /// own caption from its Tag. Buttons here get no tooltip.
    /// </summary>
    private void LocalizePopup(Microsoft.Office.Core.CommandBarPopup popup)
    {
        if (popup != null)
        {
            Microsoft.Office.Core.CommandBarControls controls = popup.Controls;
            int index = controls.Count;
            while (index > 0)
            {
                Microsoft.Office.Core.CommandBarControl commandBarControl = controls[index];
                switch (commandBarControl.Type)
                {
                    case Microsoft.Office.Core.MsoControlType.msoControlPopup:
                        LocalizePopup(commandBarControl as Microsoft.Office.Core.CommandBarPopup);
                        break;
                    case Microsoft.Office.Core.MsoControlType.msoControlButton:
                        {
                            Microsoft.Office.Core.CommandBarButton commandBarButton = commandBarControl as Microsoft.Office.Core.CommandBarButton;
                            commandBarButton.Caption = translator.GetCaption(commandBarButton.Tag, string.Empty);
                            break;
                        }
                    case Microsoft.Office.Core.MsoControlType.msoControlComboBox:
                        {
                            if (!(commandBarControl is Microsoft.Office.Core.CommandBarComboBox commandBarComboBox))
                            {
                                break;
                            }
                            for (int i = 1; i <= commandBarComboBox.ListCount; i++)
                            {
                                commandBarComboBox[i] = translator.GetCaption(StringTable.bir(523263181) + i, commandBarComboBox[i]);
                            }
                            break;
                        }
                    case Microsoft.Office.Core.MsoControlType.msoControlDropdown:
                        {
                            if (!(commandBarControl is Microsoft.Office.Core.CommandBarComboBox commandBarComboBox2) || commandBarControl.Type != Microsoft.Office.Core.MsoControlType.msoControlDropdown)
                            {
                                break;
                            }
                            for (int j = 1; j <= commandBarComboBox2.ListCount; j++)
                            {
                                commandBarComboBox2[j] = translator.GetCaption(StringTable.bir(523263221) + j, commandBarComboBox2[j]);
                            }
                            break;
                        }
                }
                Marshal.ReleaseComObject(commandBarControl);
                index--;
            }
            Marshal.ReleaseComObject(controls);
        }
        // This line sits outside the null check, so a null popup skips the children and then
        // dereferences null here.
        popup.Caption = translator.GetCaption(popup.Tag, string.Empty);
    }

    public Microsoft.Office.Core.CommandBarControl FindControlById(int id, bool recursive)
    {
        if (commandBars == null)
        {
            return null;
        }
        // Type.Missing leaves the type, tag and visibility criteria unused. recursive also
        // searches the submenus of popups.
        return commandBars.FindControl(Type.Missing, id, Type.Missing, Type.Missing, recursive);
    }

    public Microsoft.Office.Core.CommandBarControl FindControlByType(Microsoft.Office.Core.MsoControlType type, int id, bool recursive)
    {
        if (commandBars == null)
        {
            return null;
        }
        // Same search as FindControlById, but also limited to controls of the given type.
        return commandBars.FindControl(type, id, Type.Missing, Type.Missing, recursive);
    }

    public Microsoft.Office.Core.CommandBarControls FindControls2(Microsoft.Office.Core.MsoControlType type, int id, bool recursive)
    {
        if (commandBars == null)
        {
            return null;
        }
        // Returns all matches as one collection instead of the first; the tag and visibility
        // criteria are left unset.
        return commandBars.FindControls(type, id, Type.Missing, recursive);
    }
}
