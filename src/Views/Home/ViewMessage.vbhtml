@ModelType List(Of SelfDestructMessage)
<h2>Self Destruct Message</h2>
@For Each item In Model
    @<pre>@item.Message</pre>
    @<p>@item.ViewsLeftMessage</p>
Next
