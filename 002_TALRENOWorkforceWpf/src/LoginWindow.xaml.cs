/*
 * Runs one sign-in dialog in one of three modes set at construction: logging in, creating the
 * first administrator, or setting a required new password. The constructor shows or hides field
 * groups and relabels controls for the mode. Submit_Click checks the input, calls the matching
 * StoreAuth method and closes with DialogResult true. In login mode the caller reads Session after
 * the dialog closes.
 */
using BelvoRix;
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;

namespace TALRENO.Workforce.Wpf;

public partial class LoginWindow : Window {
    private readonly AuthMode _mode;
    public UserSession Session { get; private set; }
    /// <summary>
    /// Change-password mode needs a session passed here, because Submit_Click throws when Session
    /// is null.
    /// </summary>
    public LoginWindow(AuthMode mode, UserSession session = null) {
        InitializeComponent();
        _mode = mode;
        Title = "TALRENO Workforce — Live";
        Session = session;
        string logo = System.IO.Path.Combine(AppContext.BaseDirectory, "Assets", "talreno-logo.png");
        if(File.Exists(logo)) BadgeImage.Source = new BitmapImage(new(logo));
        if(mode==AuthMode.Setup) { TitleText.Text="Create administrator"; SubtitleText.Text="First-run setup. Choose a password of at least 12 characters."; DisplayFields.Visibility=ConfirmFields.Visibility=Visibility.Visible; Submit.Content="Create administrator"; }
        else if(mode==AuthMode.ChangePassword) { TitleText.Text="Set a new password"; SubtitleText.Text="Your account requires a new password of at least 12 characters.";
            UserFields.Visibility=Visibility.Collapsed; ConfirmFields.Visibility=Visibility.Visible; PasswordLabel.Content="New password"; Submit.Content="Save password"; }
        Loaded += (_,_)=> { if(_mode==AuthMode.ChangePassword) Password.Focus(); else UserName.Focus(); };
    }
    private void Submit_Click(object sender, RoutedEventArgs e) {
        ErrorText.Visibility = Visibility.Collapsed;
        try {
            // Only setup and change-password show the confirm box, so this check is skipped for
            // plain login.
            if(_mode!=AuthMode.SignIn && Password.Password!=Confirm.Password) throw new ArgumentException("Passwords do not match.");
            if(_mode==AuthMode.Setup) StoreAuth.CreateInitialAdmin(UserName.Text, DisplayNameBox.Text, Password.Password);
            else if(_mode==AuthMode.ChangePassword) StoreAuth.ChangePassword(Session ?? throw new InvalidOperationException("No account selected."), Password.Password);
            else Session = StoreAuth.Login(UserName.Text, Password.Password);
            // Both password boxes are cleared on success and on failure, so typed passwords do not
            // stay in the controls.
            Password.Clear(); Confirm.Clear(); DialogResult=true;
        } catch(Exception ex) {
            // Any exception from the checks or StoreAuth keeps the dialog open and shows its
            // message.
            Password.Clear(); Confirm.Clear(); ErrorText.Text=ex.Message; ErrorText.Visibility=Visibility.Visible; Password.Focus();
        }
    }
}
