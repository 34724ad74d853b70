<h2>Self Destruct Message</h2>
<form method="get" action="@Url.Content("~/")">
    <label for="id">Message ID</label>
    <input type="text" id="id" name="id" />
    <input type="submit" value="View Message" />
</form>
