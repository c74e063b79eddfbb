/*
 * Provides a framed dialog base class and a styled message prompt. On load, ModernDialog moves its
 * content into a frame with a header above a rounded, bordered surface. ModernPrompt.Show fills a
 * PromptWindow with MessageBox-style buttons and falls back to the standard message box when there
 * is no loaded owner.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace TALRENO.Workforce.Wpf;

/// <summary>A dialog window that wraps its content in the application's header and framed surface.</summary>
public class ModernDialog : Window {
    /// <summary>
    /// Set after the first wrap, so a later Loaded event does not nest the frame again.
    /// </summary>
    private bool decorated;

    public ModernDialog() {
        SetResourceReference(StyleProperty, typeof(Window));
        WindowStartupLocation = WindowStartupLocation.CenterOwner;
        ShowInTaskbar = false;
        UseLayoutRounding = true;
        SnapsToDevicePixels = true;
        Loaded += (_, _) => Decorate();
    }

    private void Decorate() {
        if(decorated || Content is not UIElement content) return;
        decorated = true;
        // The content must be detached first, because an element can have only one logical parent.
        Content = null;
        var frame = new DockPanel { LastChildFill = true, Margin = new Thickness(12) };
        var header = new DialogHeader(Title);
        DockPanel.SetDock(header, Dock.Top);
        frame.Children.Add(header);
        var body = new Border { CornerRadius = new CornerRadius(13), BorderThickness = new Thickness(1),
            Child = content, ClipToBounds = true };
        body.SetResourceReference(Border.BackgroundProperty, "GlassSurface");
        body.SetResourceReference(Border.BorderBrushProperty, "Line");
        frame.Children.Add(body);
        // For height-sized dialogs, the height is capped at the work area less 45, but never below
        // 300; a work area of 1040 gives 995.
        if(SizeToContent == SizeToContent.Height)
            MaxHeight = Math.Max(300, SystemParameters.WorkArea.Height - 45);
        Content = frame;
    }
}

public static class ModernPrompt {
    public static MessageBoxResult Show(Window owner, string message, string caption = "TALRENO Workforce",
            MessageBoxButton buttons = MessageBoxButton.OK,
            MessageBoxImage image = MessageBoxImage.None,
            MessageBoxResult defaultResult = MessageBoxResult.None) {
        if(owner == null || !owner.IsLoaded)
            return MessageBox.Show(message, caption, buttons, image, defaultResult);
        var dialog = new PromptWindow { Owner = owner, Title = caption };
        dialog.Message.Text = message;
        var bar = dialog.Buttons;
        // This is the result when the window closes without a button click: OK for OK, No for
        // YesNo, Cancel otherwise.
        var result = buttons == MessageBoxButton.OK ? MessageBoxResult.OK
            : buttons == MessageBoxButton.YesNo ? MessageBoxResult.No : MessageBoxResult.Cancel;
        // A button becomes the default if it matches defaultResult, or if it is a lone OK button
        // and no default was given; the Cancel button also answers Escape.
        void ok(string text, MessageBoxResult value, bool primary) {
            var button = new Button {
                Content = text, Style = (Style)dialog.FindResource(primary ? "PrimaryButton" : "SecondaryButton"),
                Margin = new Thickness(5, 0, 0, 0), MinWidth = 90,
                IsDefault = defaultResult == value || (defaultResult == MessageBoxResult.None && buttons == MessageBoxButton.OK),
                IsCancel = value == MessageBoxResult.Cancel
            };
            bar.Children.Add(button);
            button.Click += (_, _) => { result = value; dialog.Close(); };
        }
        if(buttons == MessageBoxButton.YesNo || buttons == MessageBoxButton.YesNoCancel) {
            if(buttons == MessageBoxButton.YesNoCancel) ok("Cancel", MessageBoxResult.Cancel, false);
            ok("No", MessageBoxResult.No, false); ok("Yes", MessageBoxResult.Yes, true);
        } else {
            if(buttons == MessageBoxButton.OKCancel) ok("Cancel", MessageBoxResult.Cancel, false);
            ok("OK", MessageBoxResult.OK, true);
        }
        dialog.ShowDialog();
        return result;
    }
}
