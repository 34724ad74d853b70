<h2>Locked Out</h2>
<p class="error">Too many incorrect passphrases were entered. The message has been deleted.</p>
