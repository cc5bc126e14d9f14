<!-- Placeholder: the site serves this file's content from the database. -->
