<h2>@ViewData("Message")</h2>
