http://127.0.0.1:8081/?SELECT name, price FROM products WHERE barcode = '#COD'
Product not found
