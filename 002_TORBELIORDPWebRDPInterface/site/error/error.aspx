<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Error</title></head>
<body>
<h1>An error occurred</h1>
<pre>[ERROR]</pre>
<p><a href="default.aspx">Back to the start page</a></p>
</body>
</html>
