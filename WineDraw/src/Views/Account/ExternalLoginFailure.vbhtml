<h2>Unsuccessful login with service.</h2>
