uploaddir = uploads
