using System.Security.Cryptography;

/// <summary>
/// Settings row for the whole portal. Each constructor assignment names, in its trailing comment,
/// the column the property maps to. Keep those names in step when adding or renaming a property.
/// </summary>
public class cESSysSetting : BOItem
{
    private int _id;
    private int _wSesn;
    // Public Method
    /// <summary>
    /// Class initializer
    /// </summary>
    public cESSysSetting()
    {
        // ===============
        // Class Constructs
        // ===============
        this.Id = 0; // SYS_SETTING_ID
        // WSesn is internal in both get and set, so it never leaves this assembly through the
        // public surface.
        this.WSesn = 0; // W_SESN
        this.UseSms = false; // USE_SMS
        this.UseIm = false; // USE_IM
        // Text settings start as empty strings rather than null, so callers reading an unloaded
        // object get "" for every string property.
        this.Spec = ""; // SPEC
        this.SysPwd = ""; // SYS_PWD
        // The timeout is counted in minutes. Zero is only the unloaded starting value; the shown
        // code gives it no other meaning.
        this.TimeOut = 0; // TIME_OUT
        this.LoginImage = ""; // LOGIN_IMAGE
        this.LoginNewsUrl = ""; // LOGIN_NEWS_URL
        this.LoginTitle = ""; // LOGIN_TITLE
        this.HasLoginTitle = false; // HAS_LOGIN_TITLE
        this.CustomIcon = ""; // CUSTOM_ICON
        this.UseOtpAuth = false; // USE_OTP_AUTH
        this.OtpConfName = ""; // OTP_CONF_NAME
        this.OtpConf = ""; // OTP_CONF
        this.SavePwdAllowed = false; // SAVE_PWD_ALLOWED
        this.UseNfs = false; // USE_NFS
        this.LoginHeaderImage = ""; // LOGIN_HEADER_IMAGE
        this.LoginWindowCaption = ""; // LOGIN_WINDOW_CAPTION
        this.RegUserEnabled = false; // REG_USER_ENABLED
        // Password reset is the one feature that starts enabled. A newly constructed object
        // therefore permits reset requests by e-mail or message until this is cleared, unlike
        // every other flag here.
        this.ResetPwd = true; // RESET_PWD
        this.UseSmtp = false; // USE_SMTP
        // ShowAutoLogin is not assigned in this constructor, so it starts as false only because of
        // the bool default.
        this.ConsolidatedAccount = false; // CONSOLIDATED_ACCOUNT
    }

    // ==============
    // PROPERTIES
    // ==============
    /// <summary>
    /// Ид. настроек системы
    /// </summary>
    public int Id
    {
        get { return _id; }
        // The key can be set only inside this assembly, so outside callers cannot reassign which
        // settings row the object refers to.
        internal set { _id = value; }
    }
    /// <summary>
    /// Поставщик услуг
    /// </summary>
    internal int WSesn
    {
        get { return _wSesn; }
        set { _wSesn = value; }
    }
    /// <summary>
    /// Признак разрешения работы с SMS
    /// </summary>
    public bool UseSms { get; set; }
    /// <summary>
    /// Признак разрешения работы с мгновенными сообщениями
    /// </summary>
    public bool UseIm { get; set; }
    /// <summary>
    /// Спецификация
    /// </summary>
    public string Spec { get; set; }
    /// <summary>
    /// Пароль управления настройками системы
    /// </summary>
    public string SysPwd { get; set; }
    /// <summary>
    /// Время закрытия сессии (в минутах)
    /// </summary>
    public int TimeOut { get; set; }
    /// <summary>
    /// Логотип на странице аутентификации
    /// </summary>
    public string LoginImage { get; set; }
    /// <summary>
    /// Ссылка на загрузку новостей в ленту на странице аутентификации
    /// </summary>
    public string LoginNewsUrl { get; set; }
    /// <summary>
    /// Заголовок на странице аутентификации
    /// </summary>
    public string LoginTitle { get; set; }
    /// <summary>
    /// Отрабатывать заголовок на странице аутентификации
    /// </summary>
    public bool HasLoginTitle { get; set; }
    /// <summary>
    /// Изображение в иконке
    /// </summary>
    public string CustomIcon { get; set; }
    /// <summary>
    /// Признак разрешения аутентификации с помощью одноразового пароля
    /// </summary>
    public bool UseOtpAuth { get; set; }
    /// <summary>
    /// Имя конфигурации с помощью одноразового пароля
    /// </summary>
    public string OtpConfName { get; set; }
    /// <summary>
    /// Конфигуратор с помощью одноразового пароля
    /// </summary>
    public string OtpConf { get; set; }
    /// <summary>
    /// Признак разрешения сохранения пароля пользователя на странице ввода пароля
    /// </summary>
    public bool SavePwdAllowed { get; set; }
    /// <summary>
    /// Признак разрешения работы с файловыми операциями
    /// </summary>
    public bool UseNfs { get; set; }
    /// <summary>
    /// Баннер на странице аутентификации
    /// </summary>
    public string LoginHeaderImage { get; set; }
    /// <summary>
    /// Заголовок окна страницы аутентификации
    /// </summary>
    public string LoginWindowCaption { get; set; }
    /// <summary>
    /// Признак разрешения страницы регистрации
    /// </summary>
    public bool RegUserEnabled { get; set; }
    /// <summary>
    /// Разрешить запросить пароль Email или Сообщением
    /// </summary>
    public bool ResetPwd { get; set; }
    /// <summary>
    /// Признак разрешения работы с почтовыми сообщениями
    /// </summary>
    public bool UseSmtp { get; set; }
    /// <summary>
    /// Признак доступности кнопки автоматического входа 
    /// </summary>
    public bool ShowAutoLogin { get; set; }
    /// <summary>
    /// Сквозной учет для контрагентов
    /// </summary>
    public bool ConsolidatedAccount { get; set; }

    internal override void RefreshByDB_()
    {
    }
}
