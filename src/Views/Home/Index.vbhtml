<h2>Self Destruct Message</h2>
<p>This message is protected by a passphrase.</p>
@If ViewBag.ErrorMessage IsNot Nothing Then
    @<p class="error">@ViewBag.ErrorMessage</p>
End If
<form method="post" action="@Url.Action("Index", "Home")">
    <label for="Passphrase">Passphrase</label>
    <input type="password" id="Passphrase" name="Passphrase" />
    <input type="submit" value="View Message" />
</form>
