<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>Self Destruct Message</title>
    <link href="@Url.Content("~/Content/" & Session("CssStyle"))" rel="stylesheet" type="text/css" />
</head>
<body style="background-image: url('@Url.Content("~/Content/" & Session("BackgroundImage"))')">
    <div class="panel">
        @RenderBody()
    </div>
</body>
</html>
