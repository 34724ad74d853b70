<h2>Build Mismatch</h2>
<p class="error">This message was sent from a different build and cannot be shown by this site.</p>
