@ModelType IndexViewModel
<h2>Manage your account</h2>
<dl>
    <dt>Password</dt><dd>@(If(Model.HasPassword, "Set", "None"))</dd>
    <dt>External logins</dt><dd>@Model.Logins.Count</dd>
    <dt>Phone number</dt><dd>@(If(Model.PhoneNumber, "None"))</dd>
    <dt>Two-factor authentication</dt><dd>@(If(Model.TwoFactor, "Enabled", "Disabled"))</dd>
    <dt>Browser remembered</dt><dd>@Model.BrowserRemembered</dd>
</dl>
