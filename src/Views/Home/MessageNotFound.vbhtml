<h2>Message Not Found</h2>
<p>This message does not exist. It may have been viewed already, or it has been deleted.</p>
