<h2>Error. An error occurred while processing your request.</h2>
